' Creates, loads, saves and re-keys password-encrypted URL vault files. Each file holds a JSON
' payload of areas, categories, URL entries and tombstones, encoded as UTF-8 and sealed by
' HeimdallCrypto under a key that KeyDerivationService derives with Argon2id. Every read path runs
' the same steps in the same order: check the header, derive the key, decrypt, check sizes,
' deserialize, validate the payload, then match the metadata to the payload. Any failure along the
' way becomes an exception, which is turned into a failure text. Writers first take an exclusive
' lock file next to the vault, reread and verify the current file, then write to a temp file that
' replaces the target. Keys, salts, plaintext and ciphertext buffers are zeroed in Finally blocks
' however a call ends.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services

''' <summary>
''' Holds only Shared members, and the private constructor stops anyone from creating an instance.
''' Every public function reports failure through its Boolean return value plus a ByRef failure
''' text, never through an exception.
''' </summary>
Public NotInheritable Class UrlVaultFileService

    ''' <summary>
    ''' Compared case-insensitively against Path.GetExtension, so an upper-case extension also
    ''' passes ValidateCommonArguments.
    ''' </summary>
    Private Const VaultExtension As String = ".huv"
    ''' <summary>
    ''' Written into the authenticated metadata of every file this class encrypts.
    ''' ValidateVaultMetadata requires an ordinal match on every load.
    ''' </summary>
    Private Const VaultSourceHint As String = "Heimdall URL Vault"
    ''' <summary>
    ''' Every entry and tombstone must carry exactly this ItemType, compared ordinally, so "url" in
    ''' lower case is rejected.
    ''' </summary>
    Private Const UrlVaultItemType As String = "Url"

    ''' <summary>
    ''' Also the highest version accepted, because ValidateVaultPayload rejects anything above 1.
    ''' New and saved payloads are stamped with it.
    ''' </summary>
    Private Const MinSupportedPayloadVersion As Integer = 1

    ''' <summary>
    ''' 64 MiB cap on the encrypted file. It is checked when reading a file, when bytes are passed
    ''' in and before writing, and it keeps the CInt in ReadFileLimited in range.
    ''' </summary>
    Private Const MaxVaultFileBytes As Long = 64L * 1024L * 1024L
    ''' <summary>
    ''' 32 MiB cap on the decrypted JSON. It is also applied to the ContentLength in the header,
    ''' before any key is derived.
    ''' </summary>
    Private Const MaxPlainPayloadBytes As Integer = 32 * 1024 * 1024
    ''' <summary>
    ''' 64 KiB cap on the header's metadata length.
    ''' </summary>
    Private Const MaxMetadataBytes As UInteger = 64 * 1024

    ''' <summary>
    ''' Count limits that ValidateVaultPayload checks before looking at any single item.
    ''' </summary>
    Private Const MaxEntries As Integer = 20000
    Private Const MaxTombstones As Integer = 50000
    Private Const MaxAreas As Integer = 500
    Private Const MaxCategories As Integer = 5000

    ''' <summary>
    ''' Character limits compare against String.Length in UTF-16 code units. Only the note limit is
    ''' counted in bytes.
    ''' </summary>
    Private Const MaxAreaNameChars As Integer = 128
    Private Const MaxCategoryNameChars As Integer = 256
    Private Const MaxTitleChars As Integer = 512
    Private Const MaxUrlChars As Integer = 8192
    Private Const MaxNoteBytes As Integer = 8 * 1024 * 1024

    Private Sub New()
    End Sub

    ' ------------------------------------------------------------------------
    '  Öffentliche API
    ' ------------------------------------------------------------------------

    Public Shared Function CreateNewVaultFile(
        filePath As String,
        preferredVaultId As String,
        masterPasswordBytes As Byte(),
        ByRef vault As UrlVaultPayload,
        ByRef failureReason As String) As Boolean

        ' The output parameters are reset first, so a failed call never hands back values left
        ' over from the caller.
        vault = Nothing
        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        Dim plainBytes As Byte() = Nothing
        Dim encryptedData As Byte() = Nothing
        Dim derivation As KeyDerivationResult = Nothing
        Dim salt As Byte() = Nothing

        Try
            ' The lock is taken before the existence check, so two writers using the same lock
            ' file cannot both see the file as missing and both create it.
            Using fileLock As FileStream = AcquireVaultWriteLock(filePath)
                If System.IO.File.Exists(filePath) Then
                    failureReason = "Die URL-Datei existiert bereits."
                    Return False
                End If

                Dim nowUtc As DateTime = DateTime.UtcNow
                ' A usable preferred id is only normalized: a braced or upper-case GUID becomes
                ' lower-case, hyphenated and unbraced. Null, blank or unparsable text gets a new
                ' random GUID instead.
                Dim vaultIdText As String = (If(preferredVaultId, String.Empty)).Trim()
                Dim parsedVaultId As Guid
                If Not Guid.TryParse(vaultIdText, parsedVaultId) Then
                    vaultIdText = Guid.NewGuid().ToString("D")
                Else
                    vaultIdText = parsedVaultId.ToString("D")
                End If

                ' The defaults are three areas, each with nine categories, which makes 27
                ' categories, well under MaxCategories.
                Dim areas As List(Of VaultAreaDefinition) = CreateDefaultAreas(nowUtc)
                Dim categories As List(Of VaultCategoryDefinition) = CreateDefaultCategories(areas, nowUtc)

                ' The revision starts at 0, and SaveVaultWithPassword adds one on every save.
                ' LastCleanupUtc stays at DateTime.MinValue, which ValidateVaultPayload leaves
                ' unnormalized.
                vault = New UrlVaultPayload() With {
                    .PayloadType = "HeimdallUrlVault",
                    .PayloadVersion = MinSupportedPayloadVersion,
                    .VaultId = vaultIdText,
                    .Revision = 0,
                    .CreatedAtUtc = nowUtc,
                    .UpdatedAtUtc = nowUtc,
                    .CleanupGeneration = 0,
                    .LastCleanupUtc = DateTime.MinValue,
                    .Areas = areas,
                    .Categories = categories,
                    .Settings = New UrlVaultSettingsPayload() With {
                        .PreferredAreaFilterId = String.Empty
                    },
                    .Entries = New List(Of UrlItemPayload)(),
                    .Tombstones = New List(Of VaultItemTombstonePayload)()
                }

                ' The freshly built payload goes through the same validation as a loaded one. That
                ' also normalizes its ids and timestamps before they are serialized.
                ValidateVaultPayload(vault)

                plainBytes = SerializeVault(vault)
                ValidatePlainPayloadSize(plainBytes)

                ' The derivation gets a new salt. The header receives its own copy, so the Finally
                ' block can zero the derivation and the copy independently.
                derivation = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                salt = CloneBytes(derivation.Salt)

                Dim kdfHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = derivation.KdfName,
                    .MemoryKiB = derivation.MemoryKiB,
                    .Iterations = derivation.Iterations,
                    .Parallelism = derivation.Parallelism,
                    .Salt = salt
                }

                ' BatchId carries the vault id, and every later load requires it to match the
                ' decrypted payload's VaultId.
                Dim metadata As HeimdallCrypto.EntryMetadata = CreateVaultMetadata(filePath, vault.VaultId)
                encryptedData = HeimdallCrypto.EncryptBytesWithMetadata(
                    plainBytes,
                    derivation.Key,
                    HeimdallCrypto.TypeFlags.GenericData,
                    metadata,
                    kdfHeader)

                ' The file is written only after encryption has succeeded. Returning inside the
                ' Using disposes the lock stream, and DeleteOnClose then removes the lock file.
                SaveBytesAtomic(filePath, encryptedData)
                Return True
            End Using
        Catch ex As CryptographicException
            ' The out payload is dropped on failure, so the caller never holds a vault that was
            ' never written.
            vault = Nothing
            failureReason = "Die URL-Datei konnte nicht verschlüsselt werden."
            Return False
        Catch ex As Exception
            vault = Nothing
            ' InvalidDataException and IOException messages in this class are already worded for
            ' display, so they pass through unchanged. Any other exception gets a prefix in front
            ' of its message.
            failureReason = If(TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IO.IOException,
                               ex.Message,
                               "URL-Datei konnte nicht erstellt werden: " & ex.Message)
            Return False
        Finally
            ' All derived and intermediate buffers are zeroed, including the ciphertext once it is
            ' on disk.
            ClearDerivation(derivation)
            SecureZeroSafe(salt)
            SecureZeroSafe(plainBytes)
            SecureZeroSafe(encryptedData)
        End Try
    End Function

    ''' <summary>
    ''' Reads without taking the write lock. ReadFileLimited compares the byte count against the
    ''' size it saw beforehand, which catches a file that grows or shrinks during the read.
    ''' </summary>
    Public Shared Function LoadVaultWithPassword(
        filePath As String,
        masterPasswordBytes As Byte(),
        ByRef vault As UrlVaultPayload,
        ByRef failureReason As String) As Boolean

        vault = Nothing
        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        ' An early check that gives a dedicated message. ReadFileLimited checks again and throws
        ' if the file disappears in between.
        If Not System.IO.File.Exists(filePath) Then
            failureReason = "Die URL-Datei wurde nicht gefunden."
            Return False
        End If

        Dim encryptedData As Byte() = Nothing
        ' The key and the plaintext are declared here and passed ByRef, so this Finally zeroes
        ' them whatever the internal method returns.
        Dim derivedKey As Byte() = Nothing
        Dim plainBytes As Byte() = Nothing

        Try
            encryptedData = ReadFileLimited(filePath)
            Return LoadVaultFromEncryptedBytesInternal(
                encryptedData,
                masterPasswordBytes,
                derivedKey,
                plainBytes,
                vault,
                failureReason)
        Finally
            SecureZeroSafe(encryptedData)
            SecureZeroSafe(derivedKey)
            SecureZeroSafe(plainBytes)
        End Try
    End Function

    ''' <summary>
    ''' There is no path here, so no extension check. The password, emptiness and size checks match
    ''' the file-based route.
    ''' </summary>
    Public Shared Function LoadVaultWithPasswordFromBytes(
        encryptedDataSource As Byte(),
        masterPasswordBytes As Byte(),
        ByRef vault As UrlVaultPayload,
        ByRef failureReason As String) As Boolean

        vault = Nothing
        failureReason = Nothing

        If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
            failureReason = "Masterpasswort fehlt."
            Return False
        End If

        If encryptedDataSource Is Nothing OrElse encryptedDataSource.Length = 0 Then
            failureReason = "Verschlüsselte URL-Daten fehlen."
            Return False
        End If

        If encryptedDataSource.Length > MaxVaultFileBytes Then
            failureReason = "Die verschlüsselte URL-Datei ist ungewöhnlich groß."
            Return False
        End If

        ' Works on a copy, so zeroing it in the Finally block leaves the caller's array intact.
        Dim encryptedData As Byte() = CloneBytes(encryptedDataSource)
        Dim derivedKey As Byte() = Nothing
        Dim plainBytes As Byte() = Nothing

        Try
            Return LoadVaultFromEncryptedBytesInternal(
                encryptedData,
                masterPasswordBytes,
                derivedKey,
                plainBytes,
                vault,
                failureReason)
        Finally
            SecureZeroSafe(encryptedData)
            SecureZeroSafe(derivedKey)
            SecureZeroSafe(plainBytes)
        End Try
    End Function

    ''' <summary>
    ''' The shared load pipeline. The key and the plaintext go out through ByRef so the caller can
    ''' wipe them. Every exception becomes a False result with a failure text and a cleared vault.
    ''' </summary>
    Private Shared Function LoadVaultFromEncryptedBytesInternal(
        encryptedData As Byte(),
        masterPasswordBytes As Byte(),
        ByRef derivedKey As Byte(),
        ByRef payloadPlain As Byte(),
        ByRef vault As UrlVaultPayload,
        ByRef failureReason As String) As Boolean

        Try
            Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(encryptedData)
            ' The header is validated before key derivation, so KDF parameters outside the bounds
            ' never reach DeriveKey.
            ValidateVaultHeader(header)

            derivedKey = DeriveVaultKey(masterPasswordBytes, header)

            Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
            ' metadata starts as Nothing. If the decrypt call does not fill it,
            ' ValidateVaultMetadata throws.
            payloadPlain = HeimdallCrypto.DecryptBytesWithMetadata(encryptedData, derivedKey, metadata)

            ValidatePlainPayloadSize(payloadPlain)
            vault = DeserializeVault(payloadPlain)
            ' Payload validation rewrites VaultId into the canonical "D" form before the metadata
            ' check compares it ordinally with BatchId, which was written in that same form.
            ValidateVaultPayload(vault)
            ValidateVaultMetadata(metadata, vault.VaultId)

            Return True
        Catch ex As CryptographicException
            ' If a later check failed, vault may already hold deserialized entries. Their notes
            ' are zeroed before the reference is dropped.
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Die URL-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
            Return False
        Catch ex As JsonException
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Der Inhalt der URL-Datei ist ungültig."
            Return False
        Catch ex As Exception
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = If(TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IO.IOException,
                               ex.Message,
                               "URL-Datei konnte nicht geladen werden: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses optimistic concurrency. Under the lock, the current file is decrypted with the given
    ''' password, and the save proceeds only if its VaultId and Revision equal those of the caller's
    ''' vault.
    ''' </summary>
    Public Shared Function SaveVaultWithPassword(
        filePath As String,
        masterPasswordBytes As Byte(),
        vault As UrlVaultPayload,
        ByRef failureReason As String) As Boolean

        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        If vault Is Nothing Then
            failureReason = "URL-Payload fehlt."
            Return False
        End If

        If Not System.IO.File.Exists(filePath) Then
            failureReason = "Die URL-Datei wurde nicht gefunden."
            Return False
        End If

        Dim encryptedData As Byte() = Nothing
        Dim oldPlainBytes As Byte() = Nothing
        Dim plainBytes As Byte() = Nothing
        Dim newEncryptedData As Byte() = Nothing
        Dim oldDerivedKey As Byte() = Nothing
        Dim newDerivation As KeyDerivationResult = Nothing
        Dim newSalt As Byte() = Nothing
        Dim currentVault As UrlVaultPayload = Nothing
        ' These are remembered so that any failure restores the caller's Revision and
        ' UpdatedAtUtc, and a retry starts from the state it loaded.
        Dim originalRevision As Long = vault.Revision
        Dim originalUpdatedAtUtc As DateTime = vault.UpdatedAtUtc

        Try
            ' The file is reread and decrypted under the lock. This proves the password still
            ' opens the file and yields the revision actually on disk.
            Using fileLock As FileStream = AcquireVaultWriteLock(filePath)
                encryptedData = ReadFileLimited(filePath)

                Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(encryptedData)
                ValidateVaultHeader(header)

                oldDerivedKey = DeriveVaultKey(masterPasswordBytes, header)
                Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                oldPlainBytes = HeimdallCrypto.DecryptBytesWithMetadata(encryptedData, oldDerivedKey, metadata)
                ValidatePlainPayloadSize(oldPlainBytes)

                currentVault = DeserializeVault(oldPlainBytes)
                ValidateVaultPayload(currentVault)
                ValidateVaultMetadata(metadata, currentVault.VaultId)

                ' Validating the caller's vault also normalizes it in place: ids, UTC kinds, empty
                ' lists and the area filter.
                ValidateVaultPayload(vault)
                If Not String.Equals(currentVault.VaultId, vault.VaultId, StringComparison.Ordinal) Then
                    failureReason = "Die geladene URL-Vault und die Zieldatei stimmen nicht überein."
                    Return False
                End If

                ' For example, a vault loaded at revision 4 saves as 5 only if the file still says
                ' 4. If another save already wrote 5, then 5 ≠ 4 and this save is refused.
                If currentVault.Revision <> vault.Revision Then
                    failureReason = "Die URL-Datei wurde zwischenzeitlich geändert. Bitte neu laden, bevor erneut gespeichert wird."
                    Return False
                End If

                ' Stops the increment below from going past Long.MaxValue, and reports a readable
                ' message instead.
                If vault.Revision = Long.MaxValue Then
                    Throw New InvalidDataException("Die Revisionsnummer der URL-Datei ist ungültig.")
                End If

                ' Type and version are stamped before serializing, so the written payload passes
                ' the checks on its next load.
                vault.PayloadType = "HeimdallUrlVault"
                vault.PayloadVersion = MinSupportedPayloadVersion
                vault.Revision += 1
                vault.UpdatedAtUtc = DateTime.UtcNow

                plainBytes = SerializeVault(vault)
                ValidatePlainPayloadSize(plainBytes)

                ' Every save derives a fresh key with a new salt rather than reusing the key from
                ' the old header.
                newDerivation = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                newSalt = CloneBytes(newDerivation.Salt)

                Dim kdfHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = newDerivation.KdfName,
                    .MemoryKiB = newDerivation.MemoryKiB,
                    .Iterations = newDerivation.Iterations,
                    .Parallelism = newDerivation.Parallelism,
                    .Salt = newSalt
                }

                Dim newMetadata As HeimdallCrypto.EntryMetadata = CreateVaultMetadata(filePath, vault.VaultId)
                newEncryptedData = HeimdallCrypto.EncryptBytesWithMetadata(
                    plainBytes,
                    newDerivation.Key,
                    HeimdallCrypto.TypeFlags.GenericData,
                    newMetadata,
                    kdfHeader)

                SaveBytesAtomic(filePath, newEncryptedData)
                Return True
            End Using
        Catch ex As CryptographicException
            ' Only Revision and UpdatedAtUtc are rolled back. Both failure branches restore them
            ' the same way.
            vault.Revision = originalRevision
            vault.UpdatedAtUtc = originalUpdatedAtUtc
            failureReason = "Die URL-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
            Return False
        Catch ex As Exception
            vault.Revision = originalRevision
            vault.UpdatedAtUtc = originalUpdatedAtUtc
            failureReason = If(TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IO.IOException,
                               ex.Message,
                               "URL-Datei konnte nicht gespeichert werden: " & ex.Message)
            Return False
        Finally
            ' Only the on-disk copy read for comparison is wiped. The caller's vault keeps its
            ' entries.
            ClearSensitiveData(currentVault)
            SecureZeroSafe(encryptedData)
            SecureZeroSafe(oldPlainBytes)
            SecureZeroSafe(plainBytes)
            SecureZeroSafe(newEncryptedData)
            SecureZeroSafe(oldDerivedKey)
            ClearDerivation(newDerivation)
            SecureZeroSafe(newSalt)
        End Try
    End Function

    ''' <summary>
    ''' Changes the master password. The file is checked under the lock with the old password, then
    ''' resealed under a key derived from the new one.
    ''' </summary>
    Public Shared Function RewrapVaultPassword(
        filePath As String,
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

        Dim encryptedData As Byte() = Nothing
        Dim newEncryptedData As Byte() = Nothing
        Dim oldDerivedKey As Byte() = Nothing
        Dim newDerivation As KeyDerivationResult = Nothing
        Dim newSalt As Byte() = Nothing
        Dim plainBytes As Byte() = Nothing
        Dim currentVault As UrlVaultPayload = Nothing

        Try
            Using fileLock As FileStream = AcquireVaultWriteLock(filePath)
                encryptedData = ReadFileLimited(filePath)

                Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(encryptedData)
                ValidateVaultHeader(header)

                oldDerivedKey = DeriveVaultKey(oldMasterPasswordBytes, header)
                Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                ' The payload is decrypted and fully validated first. The old password and the
                ' file's integrity are therefore proven before anything is rewritten.
                plainBytes = HeimdallCrypto.DecryptBytesWithMetadata(encryptedData, oldDerivedKey, metadata)
                ValidatePlainPayloadSize(plainBytes)

                currentVault = DeserializeVault(plainBytes)
                ValidateVaultPayload(currentVault)
                ValidateVaultMetadata(metadata, currentVault.VaultId)

                newDerivation = KeyDerivationService.CreateDerivedKey(newMasterPasswordBytes)
                newSalt = CloneBytes(newDerivation.Salt)

                Dim newKdfHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = newDerivation.KdfName,
                    .MemoryKiB = newDerivation.MemoryKiB,
                    .Iterations = newDerivation.Iterations,
                    .Parallelism = newDerivation.Parallelism,
                    .Salt = newSalt
                }

                ' RewrapEnvelope works from the old ciphertext plus both keys. The plaintext
                ' decrypted above is only used for validation and is never passed on.
                newEncryptedData = HeimdallCrypto.RewrapEnvelope(
                    encryptedData,
                    oldDerivedKey,
                    newDerivation.Key,
                    newKdfHeader)

                SaveBytesAtomic(filePath, newEncryptedData)
                Return True
            End Using
        Catch ex As CryptographicException
            ' Here a CryptographicException is reported as a wrong old password or an altered
            ' file.
            failureReason = "Das bisherige Masterpasswort ist falsch oder die URL-Datei wurde verändert."
            Return False
        Catch ex As Exception
            failureReason = If(TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IO.IOException,
                               ex.Message,
                               "URL-Datei konnte nicht neu gewrappt werden: " & ex.Message)
            Return False
        Finally
            ClearSensitiveData(currentVault)
            SecureZeroSafe(encryptedData)
            SecureZeroSafe(newEncryptedData)
            SecureZeroSafe(oldDerivedKey)
            SecureZeroSafe(plainBytes)
            ClearDerivation(newDerivation)
            SecureZeroSafe(newSalt)
        End Try
    End Function

    ''' <summary>
    ''' Zeroes each entry's note bytes, blanks its text fields and empties the entry list. Null
    ''' entries are skipped. Areas, categories, settings and tombstones are left as they are.
    ''' </summary>
    Public Shared Sub ClearSensitiveData(vault As UrlVaultPayload)
        If vault Is Nothing OrElse vault.Entries Is Nothing Then
            Return
        End If

        For Each entry As UrlItemPayload In vault.Entries
            If entry Is Nothing Then Continue For
            SecureZeroSafe(entry.NoteUtf8)
            entry.NoteUtf8 = Array.Empty(Of Byte)()
            entry.Title = String.Empty
            entry.Url = String.Empty
            entry.AreaNameSnapshot = String.Empty
            entry.CategoryNameSnapshot = String.Empty
        Next

        ' After this the caller's vault has no entries, so it cannot be saved again without
        ' reloading.
        vault.Entries.Clear()
    End Sub

    ' ------------------------------------------------------------------------
    '  Default-Modellierung
    ' ------------------------------------------------------------------------

    Private Shared Function CreateDefaultAreas(nowUtc As DateTime) As List(Of VaultAreaDefinition)
        ' SortOrder follows the array index, so the areas get 0, 1 and 2.
        Dim defaultAreaNames As String() = {"Privat", "Firma", "Verein"}
        Dim result As New List(Of VaultAreaDefinition)

        For index As Integer = 0 To defaultAreaNames.Length - 1
            result.Add(New VaultAreaDefinition() With {
                .Id = Guid.NewGuid().ToString("D"),
                .Name = defaultAreaNames(index),
                .IsActive = True,
                .SortOrder = index,
                .CreatedAtUtc = nowUtc,
                .UpdatedAtUtc = nowUtc
            })
        Next

        Return result
    End Function

    Private Shared Function CreateDefaultCategories(
        areas As List(Of VaultAreaDefinition),
        nowUtc As DateTime) As List(Of VaultCategoryDefinition)

        Dim defaultCategoryNames As String() = {
            "Allgemein",
            "Ideen",
            "Aufgaben",
            "Projekte",
            "Besprechungen",
            "Anleitungen",
            "Checklisten",
            "Archiv",
            "Sonstiges"
        }

        Dim result As New List(Of VaultCategoryDefinition)

        ' Each area receives its own set of nine categories with new ids and SortOrder 0 to 8. The
        ' names repeat across areas, which the per-area name key in ValidateCategoryDefinition
        ' allows.
        For Each area As VaultAreaDefinition In areas
            For index As Integer = 0 To defaultCategoryNames.Length - 1
                result.Add(New VaultCategoryDefinition() With {
                    .Id = Guid.NewGuid().ToString("D"),
                    .AreaId = area.Id,
                    .Name = defaultCategoryNames(index),
                    .IsActive = True,
                    .SortOrder = index,
                    .CreatedAtUtc = nowUtc,
                    .UpdatedAtUtc = nowUtc
                })
            Next
        Next

        Return result
    End Function

    ' ------------------------------------------------------------------------
    '  Validierung
    ' ------------------------------------------------------------------------

    Private Shared Function ValidateCommonArguments(
        filePath As String,
        masterPasswordBytes As Byte(),
        ByRef failureReason As String) As Boolean

        ' Path and password checks shared by every path-based entry point. The first failure sets
        ' failureReason and returns False.
        If String.IsNullOrWhiteSpace(filePath) Then
            failureReason = "Pfad der URL-Datei fehlt."
            Return False
        End If

        ' Path.GetExtension includes the dot, so it is compared directly with the constant. A path
        ' with no extension gives an empty string and fails.
        If Not StringComparer.OrdinalIgnoreCase.Equals(System.IO.Path.GetExtension(filePath), VaultExtension) Then
            failureReason = "Die URL-Datei muss die Endung .huv besitzen."
            Return False
        End If

        If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
            failureReason = "Masterpasswort der aktiven Sitzung fehlt."
            Return False
        End If

        ' Password data is capped at 1 MiB.
        If masterPasswordBytes.Length > 1024 * 1024 Then
            failureReason = "Masterpasswortdaten sind ungewöhnlich groß."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rejects a header before any key is derived, by throwing InvalidDataException. It checks, in
    ''' order: that a header is present, the type flag, the key mode, the KDF name, the KDF
    ''' parameters, the metadata length and the content length.
    ''' </summary>
    Private Shared Sub ValidateVaultHeader(header As HeimdallCrypto.HeaderInfo)
        If header Is Nothing Then
            Throw New InvalidDataException("Die URL-Datei besitzt keinen gültigen Header.")
        End If

        If header.TypeFlag <> HeimdallCrypto.TypeFlags.GenericData Then
            Throw New InvalidDataException("Die ausgewählte Datei ist keine URL-Datei.")
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Die URL-Datei verwendet keinen passwortbasierten Schlüsselmodus.")
        End If

        If Not StringComparer.OrdinalIgnoreCase.Equals(header.KdfName, "Argon2id") Then
            Throw New InvalidDataException("Die URL-Datei verwendet ein nicht unterstütztes KDF-Verfahren.")
        End If

        ' An ArgumentException from the parameter check is rethrown as InvalidDataException.
        ' Callers then show its message verbatim instead of the generic prefix.
        Try
            KeyDerivationService.ValidateParameters(
                header.KdfSalt,
                header.KdfMemoryKiB,
                header.KdfIterations,
                header.KdfParallelism)
        Catch ex As ArgumentException
            Throw New InvalidDataException("KDF-Parameter der URL-Datei liegen außerhalb der Sicherheitsgrenzen.", ex)
        End Try

        If header.MetadataLength > MaxMetadataBytes Then
            Throw New InvalidDataException("Metadatenblock der URL-Datei ist ungewöhnlich groß.")
        End If

        ' MaxPlainPayloadBytes is widened with CULng so it can be compared with the unsigned
        ' ContentLength.
        If header.ContentLength > CULng(MaxPlainPayloadBytes) Then
            Throw New InvalidDataException("Nutzdatenblock der URL-Datei ist ungewöhnlich groß.")
        End If
    End Sub

    ''' <summary>
    ''' Uses the salt and cost parameters stored in the file's own header, so a file written with
    ''' different settings still opens.
    ''' </summary>
    Private Shared Function DeriveVaultKey(masterPasswordBytes As Byte(), header As HeimdallCrypto.HeaderInfo) As Byte()
        Return KeyDerivationService.DeriveKey(
            masterPasswordBytes,
            header.KdfSalt,
            header.KdfMemoryKiB,
            header.KdfIterations,
            header.KdfParallelism)
    End Function

    ''' <summary>
    ''' FileName and the modification ticks are written but never checked on load. Only SourceHint
    ''' and BatchId are checked, so renaming the file does not break loading.
    ''' </summary>
    Private Shared Function CreateVaultMetadata(filePath As String, vaultId As String) As HeimdallCrypto.EntryMetadata
        Return New HeimdallCrypto.EntryMetadata() With {
            .FileName = System.IO.Path.GetFileName(filePath),
            .SourceHint = VaultSourceHint,
            .BatchId = vaultId,
            .ModifiedUtcTicks = DateTime.UtcNow.Ticks
        }
    End Function

    ''' <summary>
    ''' Ties the authenticated metadata to the decrypted payload. A file whose payload carries a
    ''' different vault id than its metadata is rejected.
    ''' </summary>
    Private Shared Sub ValidateVaultMetadata(metadata As HeimdallCrypto.EntryMetadata, vaultId As String)
        If metadata Is Nothing Then
            Throw New InvalidDataException("Authentifizierte URL-Metadaten fehlen.")
        End If

        If Not String.Equals(metadata.SourceHint, VaultSourceHint, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die ausgewählte Datei besitzt nicht die Kennung einer Heimdall-URL-Vault.")
        End If

        If Not String.Equals(metadata.BatchId, vaultId, StringComparison.Ordinal) Then
            Throw New InvalidDataException("VaultId in Metadaten und Nutzdaten stimmt nicht überein.")
        End If
    End Sub

    Private Shared Function SerializeVault(vault As UrlVaultPayload) As Byte()
        Return JsonSerializer.SerializeToUtf8Bytes(vault, CreateJsonOptions())
    End Function

    ''' <summary>
    ''' The size is checked again here so that this method stands on its own, whichever caller uses
    ''' it.
    ''' </summary>
    Private Shared Function DeserializeVault(payloadPlain As Byte()) As UrlVaultPayload
        If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
            Throw New InvalidDataException("URL-Payload fehlt.")
        End If

        ValidatePlainPayloadSize(payloadPlain)

        ' A JSON literal null deserializes to Nothing, and that is rejected below.
        Dim vault As UrlVaultPayload = JsonSerializer.Deserialize(Of UrlVaultPayload)(payloadPlain, CreateJsonOptions())
        If vault Is Nothing Then
            Throw New InvalidDataException("URL-Payload konnte nicht gelesen werden.")
        End If

        Return vault
    End Function

    ''' <summary>
    ''' Validates the payload and normalizes it in place. Any rule that fails throws
    ''' InvalidDataException, so the save and load paths share one set of rules.
    ''' </summary>
    Private Shared Sub ValidateVaultPayload(vault As UrlVaultPayload)
        If vault Is Nothing Then
            Throw New InvalidDataException("URL-Payload fehlt.")
        End If

        If Not String.Equals(vault.PayloadType, "HeimdallUrlVault", StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die entschlüsselten Daten sind keine Heimdall-URL-Vault.")
        End If

        ' Since MinSupportedPayloadVersion is 1, the only version accepted is exactly 1.
        If vault.PayloadVersion < MinSupportedPayloadVersion OrElse vault.PayloadVersion > 1 Then
            Throw New InvalidDataException("Nicht unterstützte URL-Payloadversion.")
        End If

        Dim vaultGuid As Guid
        If Not Guid.TryParse(vault.VaultId, vaultGuid) Then
            Throw New InvalidDataException("VaultId der URL-Datei ist ungültig.")
        End If
        ' The id is rewritten in canonical "D" form, which is the form both the metadata and the
        ' revision comparisons rely on.
        vault.VaultId = vaultGuid.ToString("D")

        If vault.Revision < 0 Then
            Throw New InvalidDataException("Revisionsnummer der URL-Datei ist ungültig.")
        End If

        If vault.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit der URL-Datei fehlt.")
        End If

        If vault.UpdatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Änderungszeit der URL-Datei fehlt.")
        End If

        vault.CreatedAtUtc = NormalizeDateTimeToUtc(vault.CreatedAtUtc)
        vault.UpdatedAtUtc = NormalizeDateTimeToUtc(vault.UpdatedAtUtc)

        If vault.CleanupGeneration < 0 Then
            Throw New InvalidDataException("Bereinigungsgeneration der URL-Datei ist ungültig.")
        End If

        If vault.LastCleanupUtc <> DateTime.MinValue Then
            vault.LastCleanupUtc = NormalizeDateTimeToUtc(vault.LastCleanupUtc)
        End If

        ' A missing JSON array becomes an empty list. A payload that omits entries or tombstones
        ' therefore still loads.
        If vault.Areas Is Nothing Then vault.Areas = New List(Of VaultAreaDefinition)()
        If vault.Categories Is Nothing Then vault.Categories = New List(Of VaultCategoryDefinition)()
        If vault.Settings Is Nothing Then vault.Settings = New UrlVaultSettingsPayload()
        If vault.Entries Is Nothing Then vault.Entries = New List(Of UrlItemPayload)()
        If vault.Tombstones Is Nothing Then vault.Tombstones = New List(Of VaultItemTombstonePayload)()

        ' Counts are checked before any per-item work, which bounds the cost of the loops below.
        If vault.Areas.Count > MaxAreas Then
            Throw New InvalidDataException("Die URL-Datei enthält ungewöhnlich viele Bereiche.")
        End If

        If vault.Categories.Count > MaxCategories Then
            Throw New InvalidDataException("Die URL-Datei enthält ungewöhnlich viele Kategorien.")
        End If

        If vault.Entries.Count > MaxEntries Then
            Throw New InvalidDataException("Die URL-Datei enthält ungewöhnlich viele Einträge.")
        End If

        If vault.Tombstones.Count > MaxTombstones Then
            Throw New InvalidDataException("Die URL-Datei enthält ungewöhnlich viele Tombstones.")
        End If

        ' The sets ignore case, so area names "Privat" and "privat" count as duplicates.
        Dim areaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim areaNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each area As VaultAreaDefinition In vault.Areas
            ValidateAreaDefinition(area, areaIds, areaNames)
        Next

        ' Categories are validated after all areas, because each one looks up its AreaId in
        ' areaIds.
        Dim categoryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim categoryKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each category As VaultCategoryDefinition In vault.Categories
            ValidateCategoryDefinition(category, areaIds, categoryIds, categoryKeys)
        Next

        ' An unparsable preferred filter is reset to empty instead of failing the load. It is not
        ' checked against the existing areas.
        NormalizePreferredAreaFilter(vault.Settings)

        ' Entries go before tombstones, because each tombstone must not reuse an active entry id.
        Dim activeEntryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each entry As UrlItemPayload In vault.Entries
            ValidateVaultEntry(entry, activeEntryIds)
        Next

        Dim tombstoneIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tombstone As VaultItemTombstonePayload In vault.Tombstones
            ValidateVaultTombstone(tombstone, activeEntryIds, tombstoneIds)
        Next
    End Sub

    Private Shared Sub ValidateAreaDefinition(
        area As VaultAreaDefinition,
        areaIds As HashSet(Of String),
        areaNames As HashSet(Of String))

        If area Is Nothing Then
            Throw New InvalidDataException("Die URL-Datei enthält einen leeren Bereich.")
        End If

        ' The id is normalized before it is added to the set, so differently cased or braced forms
        ' of one GUID count as duplicates.
        area.Id = NormalizeRequiredGuid(area.Id, "Ein Bereich besitzt eine ungültige Id.")
        area.Name = (If(area.Name, String.Empty)).Trim()

        If String.IsNullOrWhiteSpace(area.Name) Then
            Throw New InvalidDataException("Ein Bereich besitzt keinen Namen.")
        End If

        ValidateTextLength(area.Name, MaxAreaNameChars, "Bereichsname")

        If Not areaIds.Add(area.Id) Then
            Throw New InvalidDataException("Die URL-Datei enthält doppelte Bereichs-Ids.")
        End If

        If Not areaNames.Add(area.Name) Then
            Throw New InvalidDataException("Die URL-Datei enthält doppelte Bereichsnamen.")
        End If

        If area.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit eines Bereichs fehlt.")
        End If

        ' A missing UpdatedAtUtc is filled in from CreatedAtUtc, while a missing CreatedAtUtc is
        ' fatal.
        If area.UpdatedAtUtc = DateTime.MinValue Then
            area.UpdatedAtUtc = area.CreatedAtUtc
        End If

        area.CreatedAtUtc = NormalizeDateTimeToUtc(area.CreatedAtUtc)
        area.UpdatedAtUtc = NormalizeDateTimeToUtc(area.UpdatedAtUtc)
    End Sub

    Private Shared Sub ValidateCategoryDefinition(
        category As VaultCategoryDefinition,
        areaIds As HashSet(Of String),
        categoryIds As HashSet(Of String),
        categoryKeys As HashSet(Of String))

        If category Is Nothing Then
            Throw New InvalidDataException("Die URL-Datei enthält eine leere Kategorie.")
        End If

        category.Id = NormalizeRequiredGuid(category.Id, "Eine Kategorie besitzt eine ungültige Id.")
        category.AreaId = NormalizeRequiredGuid(category.AreaId, "Eine Kategorie besitzt eine ungültige Bereichs-Id.")
        category.Name = (If(category.Name, String.Empty)).Trim()

        If Not areaIds.Contains(category.AreaId) Then
            Throw New InvalidDataException("Eine Kategorie verweist auf einen nicht vorhandenen Bereich.")
        End If

        If String.IsNullOrWhiteSpace(category.Name) Then
            Throw New InvalidDataException("Eine Kategorie besitzt keinen Namen.")
        End If

        ValidateTextLength(category.Name, MaxCategoryNameChars, "Kategoriename")

        If Not categoryIds.Add(category.Id) Then
            Throw New InvalidDataException("Die URL-Datei enthält doppelte Kategorie-Ids.")
        End If

        ' The key is AreaId plus "|" plus Name, compared ignoring case. "Ideen" may exist once per
        ' area, but "Ideen" and "ideen" in the same area are rejected.
        If Not categoryKeys.Add(category.AreaId & "|" & category.Name) Then
            Throw New InvalidDataException("Ein Bereich enthält doppelte Kategorienamen.")
        End If

        If category.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit einer Kategorie fehlt.")
        End If

        If category.UpdatedAtUtc = DateTime.MinValue Then
            category.UpdatedAtUtc = category.CreatedAtUtc
        End If

        category.CreatedAtUtc = NormalizeDateTimeToUtc(category.CreatedAtUtc)
        category.UpdatedAtUtc = NormalizeDateTimeToUtc(category.UpdatedAtUtc)
    End Sub

    ''' <summary>
    ''' A blank filter becomes empty. A parsable one becomes canonical "D" form. Anything else also
    ''' becomes empty.
    ''' </summary>
    Private Shared Sub NormalizePreferredAreaFilter(settings As UrlVaultSettingsPayload)
        If settings Is Nothing Then
            Return
        End If

        Dim text As String = (If(settings.PreferredAreaFilterId, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            settings.PreferredAreaFilterId = String.Empty
            Return
        End If

        Dim parsed As Guid
        If Guid.TryParse(text, parsed) Then
            settings.PreferredAreaFilterId = parsed.ToString("D")
        Else
            settings.PreferredAreaFilterId = String.Empty
        End If
    End Sub

    Private Shared Sub ValidateVaultEntry(entry As UrlItemPayload, uniqueIds As HashSet(Of String))
        If entry Is Nothing Then
            Throw New InvalidDataException("Die URL-Datei enthält einen leeren Eintrag.")
        End If

        ' The id is normalized and checked for duplicates before the type check. A bad id
        ' therefore reports the id error first.
        entry.Id = NormalizeRequiredGuid(entry.Id, "Ein URL-Eintrag besitzt eine ungültige Id.")

        If Not uniqueIds.Add(entry.Id) Then
            Throw New InvalidDataException("Die URL-Datei enthält doppelte Eintrags-Ids.")
        End If

        If Not String.Equals(entry.ItemType, UrlVaultItemType, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die URL-Datei enthält einen nicht unterstützten Eintragstyp.")
        End If

        ' AreaId and CategoryId may be blank, which becomes an empty string, but text that is
        ' present must parse as a GUID.
        entry.AreaId = NormalizeOptionalGuid(entry.AreaId, "Bereichs-Id eines URL-Eintrags ist ungültig.")
        entry.CategoryId = NormalizeOptionalGuid(entry.CategoryId, "Kategorie-Id eines URL-Eintrags ist ungültig.")

        ' Snapshot names use the same limits as the area and category names they copy. Null text
        ' passes ValidateTextLength.
        ValidateTextLength(entry.AreaNameSnapshot, MaxAreaNameChars, "Bereichs-Snapshot")
        ValidateTextLength(entry.CategoryNameSnapshot, MaxCategoryNameChars, "Kategorie-Snapshot")
        ValidateTextLength(entry.Title, MaxTitleChars, "Titel/Beschreibung")
        ValidateTextLength(entry.Url, MaxUrlChars, "URL")
        ValidateByteLength(entry.NoteUtf8, MaxNoteBytes, "Notiz")

        If entry.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit eines URL-Eintrags fehlt.")
        End If

        If entry.UpdatedAtUtc = DateTime.MinValue Then
            entry.UpdatedAtUtc = entry.CreatedAtUtc
        End If

        entry.CreatedAtUtc = NormalizeDateTimeToUtc(entry.CreatedAtUtc)
        entry.UpdatedAtUtc = NormalizeDateTimeToUtc(entry.UpdatedAtUtc)
    End Sub

    Private Shared Sub ValidateVaultTombstone(
        tombstone As VaultItemTombstonePayload,
        activeEntryIds As HashSet(Of String),
        tombstoneIds As HashSet(Of String))

        If tombstone Is Nothing Then
            Throw New InvalidDataException("Die URL-Datei enthält einen leeren Tombstone.")
        End If

        tombstone.Id = NormalizeRequiredGuid(tombstone.Id, "Ein Tombstone besitzt eine ungültige Id.")

        ' A tombstone may not share an id with an entry, so an item cannot be both deleted and
        ' active.
        If activeEntryIds IsNot Nothing AndAlso activeEntryIds.Contains(tombstone.Id) Then
            Throw New InvalidDataException("Die URL-Datei enthält einen Tombstone zu einem aktiven Eintrag.")
        End If

        If tombstoneIds IsNot Nothing AndAlso Not tombstoneIds.Add(tombstone.Id) Then
            Throw New InvalidDataException("Die URL-Datei enthält doppelte Tombstone-Ids.")
        End If

        If Not String.Equals(tombstone.ItemType, UrlVaultItemType, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die URL-Datei enthält einen nicht unterstützten Tombstone-Typ.")
        End If

        If tombstone.DeletedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Löschzeit eines Tombstones fehlt.")
        End If

        tombstone.DeletedAtUtc = NormalizeDateTimeToUtc(tombstone.DeletedAtUtc)

        ' SourceUpdatedAtUtc is optional: DateTime.MinValue stays as it is, and any other value is
        ' normalized.
        If tombstone.SourceUpdatedAtUtc <> DateTime.MinValue Then
            tombstone.SourceUpdatedAtUtc = NormalizeDateTimeToUtc(tombstone.SourceUpdatedAtUtc)
        End If
    End Sub

    ''' <summary>
    ''' Parses the value and returns it in "D" form: lower case, hyphens, no braces. Null or
    ''' malformed text throws with the given message.
    ''' </summary>
    Private Shared Function NormalizeRequiredGuid(value As String, errorMessage As String) As String
        Dim parsed As Guid
        If Not Guid.TryParse(value, parsed) Then
            Throw New InvalidDataException(errorMessage)
        End If

        Return parsed.ToString("D")
    End Function

    ''' <summary>
    ''' Null, empty or whitespace gives an empty string. Any other text must be a valid GUID once
    ''' trimmed.
    ''' </summary>
    Private Shared Function NormalizeOptionalGuid(value As String, errorMessage As String) As String
        Dim text As String = (If(value, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return String.Empty
        End If

        Return NormalizeRequiredGuid(text, errorMessage)
    End Function

    ''' <summary>
    ''' DateTime.MinValue passes through unchanged. A Local value is converted using the machine's
    ''' offset. An Unspecified value is only relabelled: 10:00 Unspecified becomes 10:00 UTC with no
    ''' shift.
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

        Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' Null passes. Length counts UTF-16 code units, so a character outside the BMP counts as two.
    ''' </summary>
    Private Shared Sub ValidateTextLength(value As String, maxChars As Integer, fieldName As String)
        If value IsNot Nothing AndAlso value.Length > maxChars Then
            Throw New InvalidDataException(fieldName & " der URL-Vault ist ungewöhnlich groß.")
        End If
    End Sub

    Private Shared Sub ValidateByteLength(value As Byte(), maxBytes As Integer, fieldName As String)
        If value IsNot Nothing AndAlso value.Length > maxBytes Then
            Throw New InvalidDataException(fieldName & " der URL-Vault ist ungewöhnlich groß.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects both an empty buffer and one above 32 MiB. It runs before deserializing and again
    ''' after serializing.
    ''' </summary>
    Private Shared Sub ValidatePlainPayloadSize(payloadPlain As Byte())
        If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
            Throw New InvalidDataException("URL-Payload fehlt.")
        End If

        If payloadPlain.Length > MaxPlainPayloadBytes Then
            Throw New InvalidDataException("Der entschlüsselte URL-Payload ist ungewöhnlich groß.")
        End If
    End Sub

    ' ------------------------------------------------------------------------
    '  Dateiebene
    ' ------------------------------------------------------------------------

    Private Shared Function ReadFileLimited(filePath As String) As Byte()
        ' Reads the whole file into a buffer sized from FileInfo.Length. The checks for missing,
        ' empty and oversized files come before any allocation.
        Dim vaultFileInfo As New IO.FileInfo(filePath)

        If Not vaultFileInfo.Exists Then
            Throw New IO.FileNotFoundException("Die URL-Datei wurde nicht gefunden.", filePath)
        End If

        If vaultFileInfo.Length <= 0 Then
            Throw New InvalidDataException("Die URL-Datei ist leer.")
        End If

        If vaultFileInfo.Length > MaxVaultFileBytes Then
            Throw New InvalidDataException("Die URL-Datei ist ungewöhnlich groß.")
        End If

        ' The cast cannot overflow, because the length was just capped at 64 MiB.
        Dim buffer As Byte() = New Byte(CInt(vaultFileInfo.Length) - 1) {}
        Dim offset As Integer = 0

        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 65536, FileOptions.SequentialScan)
            While offset < buffer.Length
                ' Read may return fewer bytes than requested, so the loop continues until the
                ' buffer is full. A return of 0 means the file shrank after its size was taken.
                ' EndOfStreamException is an IOException, so its message reaches the caller as is.
                Dim bytesRead As Integer = stream.Read(buffer, offset, buffer.Length - offset)
                If bytesRead <= 0 Then
                    Throw New EndOfStreamException("Die URL-Datei wurde während des Lesens verändert.")
                End If
                offset += bytesRead
            End While

            ' Any byte left after the expected length means the file grew during the read.
            If stream.ReadByte() <> -1 Then
                Throw New IOException("Die URL-Datei wurde während des Lesens verändert.")
            End If
        End Using

        Return buffer
    End Function

    ''' <summary>
    ''' The directory is created first, so the lock file can be made even for a new vault in a
    ''' folder that does not exist yet.
    ''' </summary>
    Private Shared Function AcquireVaultWriteLock(filePath As String) As FileStream
        Dim directoryPath As String = System.IO.Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            System.IO.Directory.CreateDirectory(directoryPath)
        End If

        Dim lockPath As String = filePath & ".lock"
        Try
            ' FileShare.None makes a second open of the lock file fail with an IOException while
            ' this stream is alive. DeleteOnClose removes the lock file when the stream is
            ' disposed. The lock only affects code that opens this same path.
            Return New FileStream(
                lockPath,
                FileMode.OpenOrCreate,
                FileAccess.ReadWrite,
                FileShare.None,
                1,
                FileOptions.DeleteOnClose)
        Catch ex As IO.IOException
            Throw New IOException("Die URL-Datei wird bereits von einer anderen Heimdall-Instanz bearbeitet.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes to a temp file first and swaps it in only after it has been flushed. A failed write
    ''' therefore leaves the current vault file untouched.
    ''' </summary>
    Private Shared Sub SaveBytesAtomic(filePath As String, encryptedData As Byte())
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New InvalidDataException("Verschlüsselte URL-Daten fehlen.")
        End If

        If encryptedData.Length > MaxVaultFileBytes Then
            Throw New InvalidDataException("Die verschlüsselte URL-Datei ist ungewöhnlich groß.")
        End If

        Dim directoryPath As String = System.IO.Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            System.IO.Directory.CreateDirectory(directoryPath)
        End If

        ' The random suffix keeps CreateNew from colliding with a temp file left behind by an
        ' earlier run.
        Dim tempPath As String = filePath & ".tmp-" & Guid.NewGuid().ToString("N")
        Dim backupPath As String = filePath & ".bak"

        Try
            Using stream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                65536,
                FileOptions.WriteThrough)

                stream.Write(encryptedData, 0, encryptedData.Length)
                ' Flush(True) pushes the data through to the disk before the file is swapped in.
                stream.Flush(True)
            End Using

            If System.IO.File.Exists(filePath) Then
                ' The previous backup is removed first. Replace then moves the current file to the
                ' backup name and puts the temp file in its place.
                If System.IO.File.Exists(backupPath) Then
                    System.IO.File.Delete(backupPath)
                End If

                System.IO.File.Replace(tempPath, filePath, backupPath, True)
            Else
                ' When no target exists yet, as for a new vault, the temp file is simply renamed.
                System.IO.File.Move(tempPath, filePath)
            End If
        Finally
            ' After a successful Replace or Move the temp file no longer exists. It is only found
            ' here after a failure. A failed delete is swallowed, so the original exception still
            ' reaches the caller.
            If System.IO.File.Exists(tempPath) Then
                Try
                    System.IO.File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A new options instance is made per call. Property names must match in case. MaxDepth 16
    ''' makes deeper JSON fail with a JsonException.
    ''' </summary>
    Private Shared Function CreateJsonOptions() As JsonSerializerOptions
        Return New JsonSerializerOptions() With {
            .WriteIndented = False,
            .PropertyNameCaseInsensitive = False,
            .MaxDepth = 16
        }
    End Function

    ''' <summary>
    ''' Null or empty input returns the shared empty array. Zeroing that array does nothing, because
    ''' it has no elements.
    ''' </summary>
    Private Shared Function CloneBytes(value As Byte()) As Byte()
        If value Is Nothing OrElse value.Length = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Return DirectCast(value.Clone(), Byte())
    End Function

    ''' <summary>
    ''' Zeroes the derived key and the salt, then drops both references, so later use of the result
    ''' sees Nothing rather than zeroed material.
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
    ''' CryptographicOperations.ZeroMemory is not removed by the optimizer. The null check lets
    ''' every Finally block call this without guards.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then
            Return
        End If

        CryptographicOperations.ZeroMemory(buffer)
    End Sub

End Class

End Namespace
