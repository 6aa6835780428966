Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net

Namespace Services
Public NotInheritable Class NotesVaultOnlineSyncService
    ''' <summary>
    ''' Upper bound for a downloaded vault: 64 × 1024 × 1024 = 67,108,864 bytes.
    ''' ReadStreamToLimitedBytes and ToLimitedByteArray throw InvalidDataException once a download
    ''' goes past it, so an oversized remote file is rejected before it is decrypted or merged.
    ''' </summary>
    Private Const MaxOnlineVaultBytes As Long = 64L * 1024L * 1024L ' 64 MiB

    ''' <summary>
    ''' Private constructor, because the class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs SyncOnlineVault on a thread-pool thread so network, decryption and file I/O stay off
    ''' the caller's thread. No cancellation is offered. The masterPasswordBytes array is read
    ''' inside the task, not copied first, so the caller must keep its contents intact until the
    ''' task completes. Failures arrive as a result with Success = False rather than as a faulted
    ''' task, because SyncOnlineVault catches every exception.
    ''' </summary>
    Public Shared Function SyncOnlineVaultAsync(storage As Models.StorageSettings,
                                                onlineFileName As String,
                                                localVaultFilePath As String,
                                                masterPasswordBytes As Byte()) As Threading.Tasks.Task(Of NotesVaultOnlineSyncResult)
        Return Threading.Tasks.Task.Run(Function() SyncOnlineVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function

    ''' <summary>
    ''' Thread-pool wrapper for AdoptOnlineVaultAsLocal, which replaces the local vault file with
    ''' the downloaded online file after checking that it opens with the session password. As with
    ''' the other wrappers, masterPasswordBytes must stay unchanged until the task finishes.
    ''' </summary>
    Public Shared Function AdoptOnlineVaultAsLocalAsync(storage As Models.StorageSettings,
                                                        onlineFileName As String,
                                                        localVaultFilePath As String,
                                                        masterPasswordBytes As Byte()) As Threading.Tasks.Task(Of NotesVaultOnlineSyncResult)
        Return Threading.Tasks.Task.Run(Function() AdoptOnlineVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function


    ''' <summary>
    ''' Thread-pool wrapper for CleanupTombstonesOnline. That method first merges local and online,
    ''' then empties the tombstone list, raises CleanupGeneration and uploads the result. Errors
    ''' come back through the returned NotesVaultMaintenanceResult, not as exceptions.
    ''' </summary>
    Public Shared Function CleanupTombstonesOnlineAsync(storage As Models.StorageSettings,
                                                        onlineFileName As String,
                                                        localVaultFilePath As String,
                                                        masterPasswordBytes As Byte()) As Threading.Tasks.Task(Of NotesVaultMaintenanceResult)
        Return Threading.Tasks.Task.Run(Function() CleanupTombstonesOnline(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function
    ''' <summary>
    ''' Runs the same SyncOnlineVault as SyncOnlineVaultAsync, so it downloads, merges, saves and
    ''' uploads exactly as a normal sync does. The NotesVaultOnlineSyncResult it produces is handed
    ''' back as a NotesVaultOnlineAnalysisResult.
    ''' </summary>
    Public Shared Function PrepareAndAnalyzeOnlineVaultAsync(storage As Models.StorageSettings,
                                                             onlineFileName As String,
                                                             localVaultFilePath As String,
                                                             masterPasswordBytes As Byte()) As Threading.Tasks.Task(Of NotesVaultOnlineAnalysisResult)
        Return Threading.Tasks.Task.Run(Of NotesVaultOnlineAnalysisResult)(Function() SyncOnlineVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function

    ''' <summary>
    ''' Thread-pool wrapper for EnsureOnlineVaultExists. It needs no password, because nothing is
    ''' decrypted: it only checks for the remote file and, when that file is absent, uploads the
    ''' local encrypted file unchanged.
    ''' </summary>
    Public Shared Function EnsureOnlineVaultExistsAsync(storage As Models.StorageSettings,
                                                        onlineFileName As String,
                                                        localVaultFilePath As String) As Threading.Tasks.Task(Of NotesVaultOnlineEnsureResult)
        Return Threading.Tasks.Task.Run(Function() EnsureOnlineVaultExists(storage, onlineFileName, localVaultFilePath))
    End Function

    ''' <summary>
    ''' Entry point for a normal sync. It validates settings and password, then dispatches on the
    ''' protocol. The FTP and SFTP branches both end in MergeOnlineBytesIntoLocalFile, so the merge
    ''' rules are the same for both protocols and only the transport differs. Any exception from
    ''' validation, transport or merge is caught and becomes Success = False, with the exception
    ''' text as Message.
    ''' </summary>
    Private Shared Function SyncOnlineVault(storage As Models.StorageSettings,
                                            onlineFileName As String,
                                            localVaultFilePath As String,
                                            masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim result As New NotesVaultOnlineSyncResult()

        Try
            Dim validationReason As String = Nothing
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationReason) Then
                result.Success = False
                result.Message = validationReason
                Return result
            End If

            ' The password bytes are needed to decrypt both vault copies. Null or empty stops the
            ' sync here, before any network traffic.
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Success = False
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            ' The protocol name is trimmed and uppercased, so " sftp " selects SFTP.
            ' ValidateArguments normalizes it the same way, so validation and dispatch always
            ' agree on the protocol.
            Dim protocol = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

            Select Case protocol
                Case "SFTP"
                    Return SyncSftpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                ' An empty protocol is treated as FTP. Whether TLS is used is decided later in
                ' CreateFtpRequest, which turns it on only for "FTPS". Plain "FTP" and an empty
                ' value both connect without TLS, although the vault bytes themselves stay
                ' encrypted.
                Case "FTPS", "FTP", ""
                    Return SyncFtpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case Else
                    result.Success = False
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & protocol
                    Return result
            End Select

        Catch ex As Exception
            ' Catch-all for transport errors (WebException, or SSH.NET exceptions rethrown by
            ' InvokeObject), IO errors and the size limit. All of them end here as a failed result
            ' and never reach the caller as exceptions.
            result.Success = False
            result.Message = ex.Message
            Return result
        End Try
    End Function


    ''' <summary>
    ''' Same validation and protocol dispatch as SyncOnlineVault, but the chosen branch overwrites
    ''' the local file with the online one instead of merging. This is the path used when the
    ''' VaultIds differ and the online copy is to become the local working file.
    ''' </summary>
    Private Shared Function AdoptOnlineVaultAsLocal(storage As Models.StorageSettings,
                                                    onlineFileName As String,
                                                    localVaultFilePath As String,
                                                    masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim result As New NotesVaultOnlineSyncResult()

        Try
            Dim validationReason As String = Nothing
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationReason) Then
                result.Success = False
                result.Message = validationReason
                Return result
            End If

            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Success = False
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            Dim protocol = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

            Select Case protocol
                Case "SFTP"
                    Return AdoptSftpVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case "FTPS", "FTP", ""
                    Return AdoptFtpVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case Else
                    result.Success = False
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & protocol
                    Return result
            End Select

        Catch ex As Exception
            result.Success = False
            result.Message = ex.Message
            Return result
        End Try
    End Function


    ''' <summary>
    ''' Same validation and dispatch pattern as SyncOnlineVault. The protocol branches download the
    ''' online vault, run CleanupOnlineBytesAndLocalFile and upload when needed. Exceptions thrown
    ''' inside CleanupOnlineBytesAndLocalFile, such as from its backup copy, are caught here and
    ''' become a failed result.
    ''' </summary>
    Private Shared Function CleanupTombstonesOnline(storage As Models.StorageSettings,
                                                    onlineFileName As String,
                                                    localVaultFilePath As String,
                                                    masterPasswordBytes As Byte()) As NotesVaultMaintenanceResult
        Dim result As New NotesVaultMaintenanceResult()

        Try
            Dim validationReason As String = Nothing
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationReason) Then
                result.Success = False
                result.Message = validationReason
                Return result
            End If

            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Success = False
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            Dim protocol = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

            Select Case protocol
                Case "SFTP"
                    Return CleanupSftpTombstones(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case "FTPS", "FTP", ""
                    Return CleanupFtpTombstones(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case Else
                    result.Success = False
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & protocol
                    Return result
            End Select

        Catch ex As Exception
            result.Success = False
            result.Message = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Does not require the master password. It still runs ValidateArguments, so the local vault
    ''' file must exist, because that file is what gets uploaded when the remote file is missing.
    ''' </summary>
    Private Shared Function EnsureOnlineVaultExists(storage As Models.StorageSettings,
                                                    onlineFileName As String,
                                                    localVaultFilePath As String) As NotesVaultOnlineEnsureResult
        Dim result As New NotesVaultOnlineEnsureResult()

        Try
            Dim validationReason As String = Nothing
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationReason) Then
                result.Success = False
                result.Message = validationReason
                Return result
            End If

            Dim protocol = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Select Case protocol
                Case "SFTP"
                    Return EnsureSftpVaultExists(storage, onlineFileName, localVaultFilePath)

                Case "FTPS", "FTP", ""
                    Return EnsureFtpVaultExists(storage, onlineFileName, localVaultFilePath)

                Case Else
                    result.Success = False
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & protocol
                    Return result
            End Select

        Catch ex As Exception
            result.Success = False
            result.Message = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first failure wins, so the message names one problem
    ''' at a time. Returns True with failureReason = Nothing when every check passes. The credential
    ''' rules depend on the protocol: SFTP accepts a password or a key file, and every other
    ''' protocol value needs a password.
    ''' </summary>
    Private Shared Function ValidateArguments(storage As Models.StorageSettings,
                                              onlineFileName As String,
                                              localVaultFilePath As String,
ByRef failureReason As String) As Boolean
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

        ' Valid TCP ports are 1 to 65535. Zero, negative values and anything from 65536 up are
        ' rejected.
        If storage.OnlinePort <= 0 OrElse storage.OnlinePort > 65535 Then
            failureReason = "Online-Port ist ungültig."
            Return False
        End If

        If String.IsNullOrWhiteSpace(onlineFileName) Then
            failureReason = "Online-Dateiname fehlt."
            Return False
        End If

        ' The local file must already exist, even for EnsureOnlineVaultExists and the adopt path.
        ' None of these operations creates a local vault from scratch.
        If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse Not File.Exists(localVaultFilePath) Then
            failureReason = "Lokale Notizen-Vault wurde nicht gefunden."
            Return False
        End If

        ' Uses the same normalization as the dispatchers, so " Sftp" is both validated with the
        ' SFTP rules and dispatched to SFTP.
        Dim protocol = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
        If protocol = "SFTP" Then
            ' Either credential is enough for SFTP. If a key path is set, CreateSftpClient
            ' authenticates with the key alone and does not use the password.
            If String.IsNullOrWhiteSpace(storage.OnlinePassword) AndAlso
               String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) Then
                failureReason = "Für SFTP fehlt Passwort oder SSH-Key."
                Return False
            End If

            ' A key path that is set must point to an existing file, so a missing key fails here
            ' with a clear message instead of inside SSH.NET.
            If Not String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) AndAlso
               Not File.Exists(storage.SshPrivateKeyPath) Then
                failureReason = "SSH-Key-Datei wurde nicht gefunden."
                Return False
            End If
        Else
            If String.IsNullOrWhiteSpace(storage.OnlinePassword) Then
                failureReason = "Online-Passwort fehlt."
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Decrypts the local file and the downloaded bytes with the same password, refuses to merge
    ''' when the VaultIds differ, merges online data into the local payload, saves the local file if
    ''' it changed and reports whether an upload is needed. It does not upload anything itself.
    ''' SyncFtpVault and SyncSftpVault upload the saved local file when OnlineUploadRequired is
    ''' True, so the online copy ends up byte-identical to the new local file.
    ''' </summary>
    Private Shared Function MergeOnlineBytesIntoLocalFile(localVaultFilePath As String,
                                                          onlineEncryptedBytes As Byte(),
                                                          masterPasswordBytes As Byte(),
                                                          remoteDisplayPath As String) As NotesVaultOnlineSyncResult
        ' ExistsAlready is True because this path runs only after the remote file was found.
        Dim result As New NotesVaultOnlineSyncResult() With {
            .ExistsAlready = True,
            .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
        }

        Dim localVault As Models.NotesVaultPayload = Nothing
        Dim onlineVault As Models.NotesVaultPayload = Nothing

        Try
            Dim failureReason As String = Nothing

            If Not NotesVaultFileService.LoadVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, failureReason) Then
                result.Success = False
                result.Message = "Lokaler Tresor konnte nicht gelesen werden: " & failureReason
                Return result
            End If

            failureReason = Nothing
            ' The online copy is decrypted from memory only and is never written to disk as a
            ' separate file.
            If Not NotesVaultFileService.LoadVaultWithPasswordFromBytes(onlineEncryptedBytes, masterPasswordBytes, onlineVault, failureReason) Then
                result.Success = False
                result.Message = "Online-Tresor konnte nicht aus dem RAM gelesen werden: " & failureReason
                Return result
            End If

            ' VaultIds are compared trimmed and case-insensitively, so " AB12 " and "ab12" match.
            Dim localVaultId = If(localVault.VaultId, String.Empty).Trim()
            Dim onlineVaultId = If(onlineVault.VaultId, String.Empty).Trim()

            result.LocalVaultId = localVaultId
            result.OnlineVaultId = onlineVaultId

            ' An empty id on either side counts as a mismatch, so two vaults that both lack an id
            ' are never merged.
            If String.IsNullOrWhiteSpace(localVaultId) OrElse
               String.IsNullOrWhiteSpace(onlineVaultId) OrElse
               Not String.Equals(localVaultId, onlineVaultId, StringComparison.OrdinalIgnoreCase) Then

                result.Success = False
                ' IsVaultIdMismatch lets the caller offer AdoptOnlineVaultAsLocal instead. Nothing
                ' has been written, locally or online, at this point.
                result.IsVaultIdMismatch = True
                result.Message = "Online-Tresor vorhanden, aber VaultId passt nicht zum lokalen Tresor. Kein Abgleich."
                Return result
            End If

            ' Null lists become empty lists, so the Count calls and the merge can iterate without
            ' null checks.
            NormalizeVaultCollections(localVault)
            NormalizeVaultCollections(onlineVault)

            ' These counts describe the inputs before merging. MergeVaultPayload sets the Final*
            ' counts afterwards.
            result.LocalEntryCount = localVault.Entries.Count
            result.OnlineEntryCount = onlineVault.Entries.Count
            result.LocalTombstoneCount = localVault.Tombstones.Count
            result.OnlineTombstoneCount = onlineVault.Tombstones.Count

            ' MergeVaultPayload writes only into localVault and fills the counters in result,
            ' including OnlineUploadRequired. onlineVault is only read and is not saved anywhere.
            Dim mergedLocalChanged = MergeVaultPayload(localVault, onlineVault, result)

            ' The local file is rewritten only when the merge changed local data, so a sync that
            ' brings nothing new from online leaves the file untouched.
            If mergedLocalChanged Then
                failureReason = Nothing
                If Not NotesVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, failureReason) Then
                    result.Success = False
                    result.Message = "Gemergter lokaler Tresor konnte nicht gespeichert werden: " & failureReason
                    Return result
                End If

                result.LocalChanged = True
            End If

            ' OnlineChanged mirrors OnlineUploadRequired. The actual upload, and setting
            ' OnlineUploaded, is done by the protocol-specific caller.
            result.OnlineChanged = result.OnlineUploadRequired

            result.Success = True
            result.Created = False
            result.Message = BuildSyncMessage(result)
            Return result
        Finally
            ' Runs on every exit path, including the early returns for load failures and VaultId
            ' mismatches, so the decrypted payloads are cleared as soon as this method ends.
            NotesVaultFileService.ClearSensitiveData(localVault)
            NotesVaultFileService.ClearSensitiveData(onlineVault)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the local vault file with the downloaded ciphertext, after checking that it
    ''' decrypts with the session password and carries a VaultId. The bytes are written exactly as
    ''' downloaded, not re-encrypted, so the local file becomes identical to the online one. A copy
    ''' of the previous local file is kept as a backup next to it. Unlike the merge path, the two
    ''' VaultIds are not compared here.
    ''' </summary>
    Private Shared Function AdoptOnlineBytesAsLocalFile(localVaultFilePath As String,
                                                        onlineEncryptedBytes As Byte(),
                                                        masterPasswordBytes As Byte(),
                                                        remoteDisplayPath As String) As NotesVaultOnlineSyncResult
        Dim result As New NotesVaultOnlineSyncResult() With {
            .Success = False,
            .ExistsAlready = True,
            .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
        }

        Dim onlineVault As Models.NotesVaultPayload = Nothing

        Try
            If String.IsNullOrWhiteSpace(localVaultFilePath) Then
                result.Message = "Lokaler Tresorpfad fehlt."
                Return result
            End If

            ' Empty input is rejected before decryption. ToLimitedByteArray already throws on an
            ' empty SFTP download, but the FTP download path can return an empty array.
            If onlineEncryptedBytes Is Nothing OrElse onlineEncryptedBytes.Length = 0 Then
                result.Message = "Online-Tresor konnte nicht gelesen werden."
                Return result
            End If

            Dim failureReason As String = Nothing
            ' Decryption only confirms that the password fits and the data is a vault. The
            ' decrypted payload is discarded in the Finally block.
            If Not NotesVaultFileService.LoadVaultWithPasswordFromBytes(onlineEncryptedBytes, masterPasswordBytes, onlineVault, failureReason) Then
                result.Message = "Online-Tresor konnte nicht aus dem RAM geprüft werden: " & failureReason
                Return result
            End If

            NormalizeVaultCollections(onlineVault)

            Dim onlineVaultId = If(onlineVault.VaultId, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(onlineVaultId) Then
                result.Message = "Online-Tresor enthält keine gültige VaultId."
                Return result
            End If

            result.OnlineVaultId = onlineVaultId
            result.OnlineEntryCount = onlineVault.Entries.Count
            result.OnlineTombstoneCount = onlineVault.Tombstones.Count
            ' After adoption the local vault holds exactly the online content, so the final local
            ' counts equal the online counts.
            result.FinalLocalEntryCount = onlineVault.Entries.Count
            result.FinalLocalTombstoneCount = onlineVault.Tombstones.Count

            ' Only computes a free file name; the copy itself happens below.
            Dim backupPath = CreateLocalMismatchBackup(localVaultFilePath)

            ' ValidateArguments checked that the file exists, but the check is repeated because
            ' time has passed during the download. LocalBackupPath stays empty when no copy was
            ' made.
            If File.Exists(localVaultFilePath) Then
                File.Copy(localVaultFilePath, backupPath, overwrite:=True)
                result.LocalBackupPath = backupPath
            End If

            Dim localDirectory = Path.GetDirectoryName(localVaultFilePath)
            If Not String.IsNullOrWhiteSpace(localDirectory) Then
                Directory.CreateDirectory(localDirectory)
            End If

            ' Writes only after the backup copy succeeded. A failure in File.Copy throws into the
            ' Catch below and leaves the local file as it was.
            File.WriteAllBytes(localVaultFilePath, onlineEncryptedBytes)

            result.Success = True
            result.LocalChanged = True
            result.AdoptedOnlineAsLocal = True
            result.Message = "Online-Tresor wurde als lokale Arbeitsdatei eingebunden."
            Return result

        Catch ex As Exception
            result.Success = False
            result.Message = ex.Message
            Return result
        Finally
            NotesVaultFileService.ClearSensitiveData(onlineVault)
        End Try
    End Function

    ''' <summary>
    ''' Cleans up tombstones in three steps. First it merges online into local exactly as a sync
    ''' does and saves the result. Then it backs up that merged file. Finally it clears the
    ''' tombstones, increments CleanupGeneration, sets LastCleanupUtc and saves again. The raised
    ''' generation makes later merges drop the tombstones of copies that have not had this cleanup,
    ''' so the purged ones do not come back. The caller uploads afterwards and restores from
    ''' LocalBackupPath if the upload fails.
    ''' </summary>
    Private Shared Function CleanupOnlineBytesAndLocalFile(localVaultFilePath As String,
                                                           onlineEncryptedBytes As Byte(),
                                                           masterPasswordBytes As Byte(),
                                                           remoteDisplayPath As String) As NotesVaultMaintenanceResult
        Dim result As New NotesVaultMaintenanceResult() With {
            .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
        }

        Dim localVault As Models.NotesVaultPayload = Nothing
        Dim onlineVault As Models.NotesVaultPayload = Nothing

        Try
            Dim failureReason As String = Nothing

            If Not NotesVaultFileService.LoadVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, failureReason) Then
                result.Success = False
                result.Message = "Lokale Vault-Datei konnte nicht gelesen werden: " & failureReason
                Return result
            End If

            failureReason = Nothing
            If Not NotesVaultFileService.LoadVaultWithPasswordFromBytes(onlineEncryptedBytes, masterPasswordBytes, onlineVault, failureReason) Then
                result.Success = False
                result.Message = "Online-Vault konnte nicht aus dem RAM gelesen werden: " & failureReason
                Return result
            End If

            Dim localVaultId = If(localVault.VaultId, String.Empty).Trim()
            Dim onlineVaultId = If(onlineVault.VaultId, String.Empty).Trim()

            result.LocalVaultId = localVaultId
            result.OnlineVaultId = onlineVaultId

            ' Same VaultId rule as the sync merge: an empty or different id stops the cleanup
            ' before anything is written.
            If String.IsNullOrWhiteSpace(localVaultId) OrElse
               String.IsNullOrWhiteSpace(onlineVaultId) OrElse
               Not String.Equals(localVaultId, onlineVaultId, StringComparison.OrdinalIgnoreCase) Then

                result.Success = False
                result.IsVaultIdMismatch = True
                result.Message = "Online-Vault vorhanden, aber VaultId passt nicht zur lokalen Vault. Löschhistorie wurde nicht bereinigt."
                Return result
            End If

            NormalizeVaultCollections(localVault)
            NormalizeVaultCollections(onlineVault)

            ' A throwaway sync result collects the merge counters. Only its OnlineUploadRequired
            ' is carried into the maintenance result.
            Dim preSyncResult As New NotesVaultOnlineSyncResult()
            Dim mergedLocalChanged = MergeVaultPayload(localVault, onlineVault, preSyncResult)

            ' Set before the cleanup so that, even when there is nothing to clean, the caller
            ' still uploads the merged state.
            result.OnlineUploadRequired = preSyncResult.OnlineUploadRequired
            If preSyncResult.OnlineUploadRequired Then
                result.OnlineChanged = True
            End If

            If mergedLocalChanged Then
                failureReason = Nothing
                ' The merge is saved before the backup is taken, so the backup holds the merged
                ' state. Restoring it after a failed cleanup upload therefore keeps any online
                ' changes that were already merged in.
                If Not NotesVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, failureReason) Then
                    result.Success = False
                    result.Message = "Gemergte lokale Vault-Datei konnte vor der Bereinigung nicht gespeichert werden: " & failureReason
                    Return result
                End If
            End If

            ' MergeVaultPayload replaces the lists with rebuilt ones, and normalizing again keeps
            ' the collections non-null before they are counted.
            NormalizeVaultCollections(localVault)

            result.BeforeTombstoneCount = localVault.Tombstones.Count
            result.FinalEntryCount = localVault.Entries.Count

            ' With no tombstones no backup is made and LocalBackupPath stays empty. If a later
            ' upload then fails, RestoreLocalFromBackupSafe does nothing.
            If localVault.Tombstones.Count <= 0 Then
                result.Success = True
                result.Message = "Löschhistorie ist bereits leer."

                If result.OnlineUploadRequired Then
                    result.Message &= " Online-Stand wird nach dem vorherigen Abgleich aktualisiert."
                End If

                result.AfterTombstoneCount = 0
                Return result
            End If

            Dim backupPath = NotesVaultMaintenanceService.CreateCleanupBackupPath(localVaultFilePath)
            ' overwrite:=False makes File.Copy throw if the path from CreateCleanupBackupPath
            ' already exists. There is no Catch in this method, so that exception becomes a failed
            ' result in CleanupTombstonesOnline, before any tombstone is cleared.
            File.Copy(localVaultFilePath, backupPath, overwrite:=False)
            result.LocalBackupPath = backupPath

            Dim utcNow = DateTime.UtcNow
            localVault.Tombstones.Clear()
            ' The increment marks this copy as having purged its tombstones. Example: local and
            ' online are both at generation 3; after the cleanup local is at 4, and the next merge
            ' against any copy still at 3 ignores that copy's tombstones.
            localVault.CleanupGeneration += 1L
            localVault.LastCleanupUtc = utcNow

            failureReason = Nothing
            ' If this save fails, the merged file is copied back from the backup so the local file
            ' is not left half-written.
            If Not NotesVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, failureReason) Then
                result.Success = False
                result.Message = "Bereinigte lokale Vault-Datei konnte nicht gespeichert werden: " & failureReason
                RestoreLocalFromBackupSafe(localVaultFilePath, backupPath)
                Return result
            End If

            ' OnlineUploadRequired is forced to True because the online copy still holds the old
            ' tombstones and the old generation.
            result.Success = True
            result.LocalChanged = True
            result.OnlineChanged = True
            result.OnlineUploadRequired = True
            result.CleanedTombstoneCount = result.BeforeTombstoneCount
            result.AfterTombstoneCount = 0
            result.CleanupGeneration = localVault.CleanupGeneration
            result.LastCleanupUtc = localVault.LastCleanupUtc
            result.Message = "Löschhistorie bereinigt: " &
                             result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                             " Einträge entfernt. Lokal und online werden aktualisiert. Sicherung: " & result.LocalBackupPath

            Return result
        Finally
            NotesVaultFileService.ClearSensitiveData(localVault)
            NotesVaultFileService.ClearSensitiveData(onlineVault)
        End Try
    End Function

    ''' <summary>
    ''' Best-effort restore used on failure paths. It copies the backup over the vault file and
    ''' swallows any error, so the caller still reports the original failure message. It does
    ''' nothing when either path is empty or the backup file is missing.
    ''' </summary>
    Private Shared Sub RestoreLocalFromBackupSafe(localVaultFilePath As String, backupPath As String)
        Try
            If Not String.IsNullOrWhiteSpace(localVaultFilePath) AndAlso
               Not String.IsNullOrWhiteSpace(backupPath) AndAlso
               File.Exists(backupPath) Then
                File.Copy(backupPath, localVaultFilePath, overwrite:=True)
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Builds a free backup path in the vault's folder, named
    ''' "&lt;name&gt;.vaultid-mismatch-backup-&lt;yyyyMMdd-HHmmss&gt;&lt;ext&gt;". Example:
    ''' "vault.hnv" gives "vault.vaultid-mismatch-backup-&lt;stamp&gt;.hnv". If that name exists,
    ''' "-1", then "-2" and so on is appended to the stamp until a name is free. A missing folder,
    ''' name or extension falls back to the current directory, "NotesVault" or ".hnv".
    ''' </summary>
    Private Shared Function CreateLocalMismatchBackup(localVaultFilePath As String) As String
        Dim directory = Path.GetDirectoryName(localVaultFilePath)
        If String.IsNullOrWhiteSpace(directory) Then
            directory = Environment.CurrentDirectory
        End If

        Dim baseName = Path.GetFileNameWithoutExtension(localVaultFilePath)
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "NotesVault"
        End If

        Dim extension = Path.GetExtension(localVaultFilePath)
        If String.IsNullOrWhiteSpace(extension) Then
            extension = ".hnv"
        End If

        ' Local wall-clock time formatted with the invariant culture, so the digits do not depend
        ' on the user's locale. Two backups made within the same second are kept apart by the
        ' suffix loop below.
        Dim stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
        Dim backupPath = Path.Combine(directory, baseName & ".vaultid-mismatch-backup-" & stamp & extension)

        Dim suffix = 1
        While File.Exists(backupPath)
            backupPath = Path.Combine(directory, baseName & ".vaultid-mismatch-backup-" & stamp & "-" & suffix.ToString(CultureInfo.InvariantCulture) & extension)
            suffix += 1
        End While

        Return backupPath
    End Function

    ''' <summary>
    ''' Merges onlineVault into localVault in place and returns whether local data changed. Areas
    ''' and categories are merged first, because their remaps rewrite AreaId and CategoryId on
    ''' localVault.Entries. The entry maps are built only after that, so the cloned entries already
    ''' carry the remapped ids. Entries and tombstones are then decided per id across both sides.
    ''' Every outcome is written into the local maps only: the online side is brought up to date
    ''' later by uploading the saved local file, so onlineChanged only decides OnlineUploadRequired.
    ''' </summary>
    Private Shared Function MergeVaultPayload(localVault As Models.NotesVaultPayload,
                                              onlineVault As Models.NotesVaultPayload,
                                              result As NotesVaultOnlineSyncResult) As Boolean
        Dim localChanged As Boolean = False
        Dim onlineChanged As Boolean = False

        ' Struktur-Merge: Bereiche und Kategorien werden über ID und Name
        ' zusammengeführt.

        localChanged = MergeAreas(localVault, onlineVault, result) OrElse localChanged
        localChanged = MergeCategories(localVault, onlineVault, result) OrElse localChanged

        ' Any local-only or locally newer area or category means the online file lacks structure
        ' that the local file has. An upload is then needed even if all entries match.
        If result.OnlineStructureUpdateCount > 0 Then
            onlineChanged = True
        End If

        ' The local order is captured before the maps, which lose order, are built. The rebuilt
        ' lists can then keep the existing sequence and only append new items.
        Dim localEntryOrder = GetEntryOrder(localVault.Entries)
        Dim localTombstoneOrder = GetTombstoneOrder(localVault.Tombstones)

        ' The maps are keyed by trimmed id, case-insensitively, and hold clones. If one list
        ' repeats an id, the last occurrence is kept.
        Dim localEntries = BuildEntryMap(localVault.Entries)
        Dim onlineEntries = BuildEntryMap(onlineVault.Entries)

        Dim localTombstones = BuildTombstoneMap(localVault.Tombstones)
        Dim onlineTombstones = BuildTombstoneMap(onlineVault.Tombstones)

        ' A side with a higher CleanupGeneration has already purged old tombstones. The other
        ' side's tombstones are left out of the merge, so purged deletion markers do not come
        ' back, and that other side takes the merged state.
        If localVault.CleanupGeneration > onlineVault.CleanupGeneration Then
            onlineTombstones.Clear()
            onlineChanged = True
        ElseIf onlineVault.CleanupGeneration > localVault.CleanupGeneration Then
            localTombstones.Clear()
            localChanged = True
        End If

        ' Each side is cleared of ids that are both an entry and a tombstone before the two sides
        ' are compared. After this, an id on one side is either an entry or a tombstone, never
        ' both, and the branches below rely on that. changed is passed ByRef, so localChanged or
        ' onlineChanged is set when anything was removed.
        RemoveInternalEntryTombstoneCollisions(localEntries, localTombstones, result, isLocal:=True, changed:=localChanged)
        RemoveInternalEntryTombstoneCollisions(onlineEntries, onlineTombstones, result, isLocal:=False, changed:=onlineChanged)

        ' The union of all ids from both sides, compared case-insensitively, so each entry and
        ' tombstone id is visited once.
        Dim allEntryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each id In localEntries.Keys
            allEntryIds.Add(id)
        Next

        For Each id In onlineEntries.Keys
            allEntryIds.Add(id)
        Next

        For Each id In localTombstones.Keys
            allEntryIds.Add(id)
        Next

        For Each id In onlineTombstones.Keys
            allEntryIds.Add(id)
        Next

        For Each id In allEntryIds
            Dim localEntry As Models.NoteItemPayload = Nothing
            Dim onlineEntry As Models.NoteItemPayload = Nothing
            Dim localTombstone As Models.VaultItemTombstonePayload = Nothing
            Dim onlineTombstone As Models.VaultItemTombstonePayload = Nothing

            localEntries.TryGetValue(id, localEntry)
            onlineEntries.TryGetValue(id, onlineEntry)
            localTombstones.TryGetValue(id, localTombstone)
            onlineTombstones.TryGetValue(id, onlineTombstone)

            ' Deleted on both sides: the later DeletedAtUtc is kept locally, and equal timestamps
            ' change nothing. In all three cases any local entry for the id is dropped.
            If localTombstone IsNot Nothing AndAlso onlineTombstone IsNot Nothing Then
                result.BothTombstoneCount += 1

                ' Example: local deleted at 10:00 UTC and online at 10:05 UTC. The online
                ' tombstone replaces the local one, and local is marked changed.
                If NormalizeUtc(onlineTombstone.DeletedAtUtc) > NormalizeUtc(localTombstone.DeletedAtUtc) Then
                    localTombstones(id) = CloneTombstone(onlineTombstone)
                    localChanged = True
                    result.OnlineNewerTombstoneCount += 1
                ElseIf NormalizeUtc(localTombstone.DeletedAtUtc) > NormalizeUtc(onlineTombstone.DeletedAtUtc) Then
                    onlineChanged = True
                    result.LocalNewerTombstoneCount += 1
                End If

                If localEntries.Remove(id) Then
                    localChanged = True
                End If

                Continue For
            End If

            ' Only the local side has a tombstone, and the deletion wins. The id stays a
            ' tombstone, and any online entry for it is not taken over, because only the local
            ' maps feed the rebuild. The online copy needs an upload to learn of the deletion.
            If localTombstone IsNot Nothing Then
                If localEntry IsNot Nothing Then
                    result.LocalTombstoneBeatsOnlineEntryCount += 1
                    onlineChanged = True
                ElseIf onlineTombstone Is Nothing Then
                    result.LocalOnlyTombstoneCount += 1
                    onlineChanged = True
                End If

                If localEntries.Remove(id) Then
                    localChanged = True
                End If

                Continue For
            End If

            ' Only the online side has a tombstone. The local entry, if any, is removed without
            ' comparing timestamps, and the tombstone is copied in. A deletion on the other side
            ' therefore also removes a note that was edited locally after that deletion.
            If onlineTombstone IsNot Nothing Then
                result.OnlineTombstoneBeatsLocalEntryCount +=
                    If(localEntry IsNot Nothing, 1, 0)

                If localEntry Is Nothing Then
                    result.OnlineOnlyTombstoneCount += 1
                End If

                If localEntry IsNot Nothing Then
                    localEntries.Remove(id)
                End If

                localTombstones(id) = CloneTombstone(onlineTombstone)
                localChanged = True
                Continue For
            End If

            ' Present as an entry on both sides: the newer UpdatedAtUtc wins. Equal timestamps
            ' keep the local copy, count as the same, and set no change flag on either side.
            If localEntry IsNot Nothing AndAlso onlineEntry IsNot Nothing Then
                Dim localTime = NormalizeUtc(localEntry.UpdatedAtUtc)
                Dim onlineTime = NormalizeUtc(onlineEntry.UpdatedAtUtc)

                ' Example: local updated at 12:00 UTC, online at 11:30 UTC. The local entry stays
                ' and the upload flag is set. With the times reversed, the online clone replaces
                ' the local entry instead.
                If localTime > onlineTime Then
                    result.LocalNewerEntryCount += 1
                    onlineChanged = True
                ElseIf onlineTime > localTime Then
                    result.OnlineNewerEntryCount += 1

                    localEntries(id) = CloneEntry(onlineEntry)
                    localChanged = True
                Else
                    result.SameTimestampEntryCount += 1
                End If

                Continue For
            End If

            ' Exists only locally, with no tombstone on either side. It is kept, and the online
            ' copy must be updated to receive it.
            If localEntry IsNot Nothing Then
                result.LocalOnlyEntryCount += 1
                onlineChanged = True
                Continue For
            End If

            ' Exists only online. It is cloned into the local map, so it is added to the local
            ' file and appended after the existing entries in title order.
            If onlineEntry IsNot Nothing Then
                result.OnlineOnlyEntryCount += 1

                localEntries(id) = CloneEntry(onlineEntry)
                localChanged = True
                Continue For
            End If
        Next

        ' The rebuild keeps the captured local order for ids that survived, then appends new ids.
        ' Removed ids drop out because they are no longer in the maps.
        localVault.Entries = RebuildEntriesPreservingLocalOrder(localEntryOrder, localEntries)
        localVault.Tombstones = RebuildTombstonesPreservingLocalOrder(localTombstoneOrder, localTombstones)

        ' Both cleanup markers take the maximum of the two sides.
        localVault.CleanupGeneration = Math.Max(localVault.CleanupGeneration, onlineVault.CleanupGeneration)
        ' LastCleanupUtc takes the later of the two values. Together with the maximum generation
        ' set above, a local copy that takes over an online cleanup also records when that cleanup
        ' happened.
        If NormalizeUtc(onlineVault.LastCleanupUtc) > NormalizeUtc(localVault.LastCleanupUtc) Then
            localVault.LastCleanupUtc = onlineVault.LastCleanupUtc
        End If

        result.FinalLocalEntryCount = localVault.Entries.Count
        result.FinalLocalTombstoneCount = localVault.Tombstones.Count

        ' Local changes also require an upload, because the uploaded file is the saved local file.
        ' If either side changed, the two files differ after the merge.
        result.OnlineUploadRequired = onlineChanged OrElse localChanged

        Return localChanged
    End Function

    ''' <summary>
    ''' Resolves ids that appear as both an entry and a tombstone within one side. The tombstone
    ''' wins when DeletedAtUtc is at or after UpdatedAtUtc; otherwise the entry wins. Example: entry
    ''' updated at 09:00 and tombstone at 09:00, so the entry is removed; entry at 09:01 and
    ''' tombstone at 09:00, so the tombstone is removed. The ids are collected into a list first
    ''' because the dictionaries are changed inside the loop.
    ''' </summary>
    Private Shared Sub RemoveInternalEntryTombstoneCollisions(entries As Dictionary(Of String, Models.NoteItemPayload),
                                                             tombstones As Dictionary(Of String, Models.VaultItemTombstonePayload),
                                                             result As NotesVaultOnlineSyncResult,
                                                             isLocal As Boolean,
                                                             ByRef changed As Boolean)
        Dim collidingIds As List(Of String) =
            entries.Keys.Where(Function(id) tombstones.ContainsKey(id)).ToList()

        For Each id In collidingIds
            If isLocal Then
                result.LocalEntryAndTombstoneSameIdCount += 1
            Else
                result.OnlineEntryAndTombstoneSameIdCount += 1
            End If

            Dim entryTime = NormalizeUtc(entries(id).UpdatedAtUtc)
            Dim tombstoneTime = NormalizeUtc(tombstones(id).DeletedAtUtc)

            If tombstoneTime >= entryTime Then
                entries.Remove(id)
            Else
                tombstones.Remove(id)
            End If

            changed = True
        Next
    End Sub

    ''' <summary>
    ''' Merges areas by id first, then by normalized name for areas that exist on both sides under
    ''' different ids. A name match moves the local area onto the online id and remaps every local
    ''' reference to it, so both copies end up with one id. Returns True only when local areas
    ''' changed. Local-only or locally newer areas instead raise OnlineStructureUpdateCount, which
    ''' MergeVaultPayload turns into an upload.
    ''' </summary>
    Private Shared Function MergeAreas(localVault As Models.NotesVaultPayload,
                                       onlineVault As Models.NotesVaultPayload,
                                       result As NotesVaultOnlineSyncResult) As Boolean
        Dim changed As Boolean = False

        Dim localAreaMap = BuildAreaMap(localVault.Areas)
        ' Built from the cloned values of localAreaMap, so lookups through either map reach the
        ' same objects. Only the first area for each name is indexed.
        Dim localAreaNameMap = BuildAreaNameMap(localAreaMap.Values)
        Dim onlineAreaMap = BuildAreaMap(onlineVault.Areas)
        ' Order list of trimmed local ids. On a name match, ReplaceOrderId swaps in the online id
        ' so the area keeps its position.
        Dim mergedAreaOrder = localVault.Areas.
            Where(Function(area) area IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(area.Id)).
            Select(Function(area) area.Id.Trim()).
            ToList()

        For Each pair In onlineAreaMap
            Dim onlineArea = pair.Value

            If onlineArea Is Nothing OrElse String.IsNullOrWhiteSpace(onlineArea.Id) Then
                Continue For
            End If

            Dim areaId = onlineArea.Id.Trim()
            Dim localArea As Models.VaultAreaDefinition = Nothing

            If localAreaMap.TryGetValue(areaId, localArea) Then
                Dim onlineTime = NormalizeUtc(onlineArea.UpdatedAtUtc)
                Dim localTime = NormalizeUtc(localArea.UpdatedAtUtc)

                ' Same id on both sides: the newer UpdatedAtUtc wins. Equal timestamps keep the
                ' local area and change nothing.
                If onlineTime > localTime Then
                    localAreaMap(areaId) = CloneArea(onlineArea)
                    result.OnlineNewerAreaCount += 1
                    changed = True
                ElseIf localTime > onlineTime Then
                    result.LocalNewerAreaCount += 1
                    result.OnlineStructureUpdateCount += 1
                End If

                Continue For
            End If

            ' No id match, so the trimmed, uppercased name is tried next. Example: local id "L1"
            ' named "Work " and online id "O7" named "work" both give the key "WORK".
            Dim nameKey = NormalizeStructureName(onlineArea.Name)
            If Not String.IsNullOrWhiteSpace(nameKey) AndAlso localAreaNameMap.TryGetValue(nameKey, localArea) Then
                Dim localAreaId = If(localArea.Id, String.Empty).Trim()

                If Not String.IsNullOrWhiteSpace(localAreaId) Then
                    ' Categories, entries and the preferred area filter in localVault are
                    ' rewritten from the local id to the online id. The old id is then removed
                    ' from the map so the area is not kept twice.
                    RemapAreaReferences(localVault, localAreaId, areaId)
                    ReplaceOrderId(mergedAreaOrder, localAreaId, areaId)
                    localAreaMap.Remove(localAreaId)
                End If

                Dim localTime = NormalizeUtc(localArea.UpdatedAtUtc)
                Dim onlineTime = NormalizeUtc(onlineArea.UpdatedAtUtc)

                ' The local content wins only when it is strictly newer, and it then takes the
                ' online id. On a tie the online copy is taken. Either way changed is True,
                ' because the id has moved.
                If localTime > onlineTime Then
                    localAreaMap(areaId) = CloneAreaWithId(localArea, areaId)
                    result.LocalNewerAreaCount += 1
                    result.OnlineStructureUpdateCount += 1
                Else
                    localAreaMap(areaId) = CloneArea(onlineArea)

                    If onlineTime > localTime Then
                        result.OnlineNewerAreaCount += 1
                    End If
                End If

                changed = True
                Continue For
            End If

            ' An online-only area is added to the local map. RebuildAreasPreservingLocalOrder
            ' later appends it by SortOrder, then by name.
            localAreaMap(areaId) = CloneArea(onlineArea)

            If Not String.IsNullOrWhiteSpace(nameKey) Then
                ' Registering the new area by name lets a later online area with the same name
                ' match it, rather than be added as a second area.
                localAreaNameMap(nameKey) = localAreaMap(areaId)
            End If

            result.OnlineOnlyAreaCount += 1
            changed = True
        Next

        ' Counted after the loop, so areas re-keyed to an online id by a name match are not
        ' counted as local-only.
        For Each pair In localAreaMap
            If Not onlineAreaMap.ContainsKey(pair.Key) Then
                result.LocalOnlyAreaCount += 1
                result.OnlineStructureUpdateCount += 1
            End If
        Next

        ' The list is rebuilt only on change. Local-only areas alone leave the local list as it
        ' was.
        If changed Then
            localVault.Areas = RebuildAreasPreservingLocalOrder(mergedAreaOrder, localAreaMap)
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Uses the same algorithm as MergeAreas, with one difference: the fallback key is
    ''' "AREAID|NAME", so a category matches only one with the same name inside the same area.
    ''' MergeAreas runs first and remaps category AreaIds to online ids, so local and online
    ''' categories in a name-matched area produce equal keys.
    ''' </summary>
    Private Shared Function MergeCategories(localVault As Models.NotesVaultPayload,
                                            onlineVault As Models.NotesVaultPayload,
                                            result As NotesVaultOnlineSyncResult) As Boolean
        Dim changed As Boolean = False

        Dim localCategoryMap = BuildCategoryMap(localVault.Categories)
        Dim localCategoryKeyMap = BuildCategoryKeyMap(localCategoryMap.Values)
        Dim onlineCategoryMap = BuildCategoryMap(onlineVault.Categories)
        Dim mergedCategoryOrder = localVault.Categories.
            Where(Function(category) category IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(category.Id)).
            Select(Function(category) category.Id.Trim()).
            ToList()

        For Each pair In onlineCategoryMap
            Dim onlineCategory = pair.Value

            If onlineCategory Is Nothing OrElse String.IsNullOrWhiteSpace(onlineCategory.Id) Then
                Continue For
            End If

            Dim categoryId = onlineCategory.Id.Trim()
            Dim localCategory As Models.VaultCategoryDefinition = Nothing

            If localCategoryMap.TryGetValue(categoryId, localCategory) Then
                Dim onlineTime = NormalizeUtc(onlineCategory.UpdatedAtUtc)
                Dim localTime = NormalizeUtc(localCategory.UpdatedAtUtc)

                If onlineTime > localTime Then
                    localCategoryMap(categoryId) = CloneCategory(onlineCategory)
                    result.OnlineNewerCategoryCount += 1
                    changed = True
                ElseIf localTime > onlineTime Then
                    result.LocalNewerCategoryCount += 1
                    result.OnlineStructureUpdateCount += 1
                End If

                Continue For
            End If

            ' Example: AreaId "o7" and name " Ideas" give the key "O7|IDEAS". An empty area id or
            ' name gives an empty key, and then no name match is tried.
            Dim categoryNameKey = BuildCategoryNameKey(onlineCategory.AreaId, onlineCategory.Name)
            If Not String.IsNullOrWhiteSpace(categoryNameKey) AndAlso localCategoryKeyMap.TryGetValue(categoryNameKey, localCategory) Then
                Dim localCategoryId = If(localCategory.Id, String.Empty).Trim()

                If Not String.IsNullOrWhiteSpace(localCategoryId) Then
                    ' Only entries reference categories, so only their CategoryId is remapped.
                    RemapCategoryReferences(localVault, localCategoryId, categoryId)
                    ReplaceOrderId(mergedCategoryOrder, localCategoryId, categoryId)
                    localCategoryMap.Remove(localCategoryId)
                End If

                Dim localTime = NormalizeUtc(localCategory.UpdatedAtUtc)
                Dim onlineTime = NormalizeUtc(onlineCategory.UpdatedAtUtc)

                If localTime > onlineTime Then
                    localCategoryMap(categoryId) = CloneCategoryWithId(localCategory, categoryId)
                    result.LocalNewerCategoryCount += 1
                    result.OnlineStructureUpdateCount += 1
                Else
                    localCategoryMap(categoryId) = CloneCategory(onlineCategory)

                    If onlineTime > localTime Then
                        result.OnlineNewerCategoryCount += 1
                    End If
                End If

                changed = True
                Continue For
            End If

            ' An online-only category is added locally and indexed by its key, so a later online
            ' category with the same key matches it.
            localCategoryMap(categoryId) = CloneCategory(onlineCategory)

            If Not String.IsNullOrWhiteSpace(categoryNameKey) Then
                localCategoryKeyMap(categoryNameKey) = localCategoryMap(categoryId)
            End If

            result.OnlineOnlyCategoryCount += 1
            changed = True
        Next

        For Each pair In localCategoryMap
            If Not onlineCategoryMap.ContainsKey(pair.Key) Then
                result.LocalOnlyCategoryCount += 1
                result.OnlineStructureUpdateCount += 1
            End If
        Next

        If changed Then
            localVault.Categories = RebuildCategoriesPreservingLocalOrder(mergedCategoryOrder, localCategoryMap)
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Makes a payload safe to merge. Null lists and settings become empty objects, a negative
    ''' CleanupGeneration becomes 0, and LastCleanupUtc is passed through NormalizeUtc.
    ''' </summary>
    Private Shared Sub NormalizeVaultCollections(vault As Models.NotesVaultPayload)
        If vault.Areas Is Nothing Then
            vault.Areas = New List(Of Models.VaultAreaDefinition)()
        End If

        If vault.Categories Is Nothing Then
            vault.Categories = New List(Of Models.VaultCategoryDefinition)()
        End If

        If vault.Settings Is Nothing Then
            vault.Settings = New Models.NotesVaultSettingsPayload()
        End If

        If vault.Entries Is Nothing Then
            vault.Entries = New List(Of Models.NoteItemPayload)()
        End If

        If vault.Tombstones Is Nothing Then
            vault.Tombstones = New List(Of Models.VaultItemTombstonePayload)()
        End If

        If vault.CleanupGeneration < 0 Then
            vault.CleanupGeneration = 0
        End If

        ' A LastCleanupUtc of Nothing, which is DateTime.MinValue, is left alone.
        If vault.LastCleanupUtc <> Nothing Then
            vault.LastCleanupUtc = NormalizeUtc(vault.LastCleanupUtc)
        End If
    End Sub


    ''' <summary>
    ''' Builds the user-facing summary from the merge counters. The entry, tombstone and structure
    ''' numbers are plain sums of outcome counters. Example: 2 local-only entries, 1 online-newer
    ''' entry and 1 local-only tombstone give "Einträge: 3, Löschvermerke: 1, Struktur: 0".
    ''' Same-timestamp entries and tombstones deleted at the same time on both sides are left out,
    ''' since they mean no difference.
    ''' </summary>
    Private Shared Function BuildSyncMessage(result As NotesVaultOnlineSyncResult) As String
        Dim entryProblemCount =
            result.LocalOnlyEntryCount +
            result.OnlineOnlyEntryCount +
            result.LocalNewerEntryCount +
            result.OnlineNewerEntryCount +
            result.LocalTombstoneBeatsOnlineEntryCount +
            result.OnlineTombstoneBeatsLocalEntryCount

        Dim tombstoneProblemCount =
            result.LocalOnlyTombstoneCount +
            result.OnlineOnlyTombstoneCount +
            result.OnlineNewerTombstoneCount +
            result.LocalNewerTombstoneCount

        Dim structureProblemCount =
            result.OnlineOnlyAreaCount +
            result.OnlineOnlyCategoryCount +
            result.OnlineNewerAreaCount +
            result.OnlineNewerCategoryCount +
            result.LocalOnlyAreaCount +
            result.LocalOnlyCategoryCount +
            result.LocalNewerAreaCount +
            result.LocalNewerCategoryCount

        Dim totalProblemCount = entryProblemCount + tombstoneProblemCount + structureProblemCount

        ' The "already in sync" text needs no counted difference and no local or online change.
        ' Collision cleanup alone sets a change flag, so it produces the detailed message instead.
        If totalProblemCount = 0 AndAlso Not result.LocalChanged AndAlso Not result.OnlineUploadRequired Then
            Return "Online-Sync: Lokal und Online sind bereits auf demselben Stand."
        End If

        Dim message = "Online-Sync abgeschlossen. Einträge: " & entryProblemCount.ToString(CultureInfo.InvariantCulture) &
                      ", Löschvermerke: " & tombstoneProblemCount.ToString(CultureInfo.InvariantCulture) &
                      ", Struktur: " & structureProblemCount.ToString(CultureInfo.InvariantCulture) &
                      ". Lokal geändert: " & If(result.LocalChanged, "ja", "nein") &
                      ". Online aktualisiert: " & If(result.OnlineUploadRequired, "ja", "nein") & "."

        If result.LocalTombstoneBeatsOnlineEntryCount > 0 OrElse
           result.OnlineTombstoneBeatsLocalEntryCount > 0 Then
            message &= " Löschvermerke wurden angewendet."
        End If

        If result.LocalEntryAndTombstoneSameIdCount > 0 OrElse
           result.OnlineEntryAndTombstoneSameIdCount > 0 Then
            message &= " Hinweis: Eintrag/Löschvermerk-Kollisionen wurden bereinigt."
        End If

        Return message
    End Function

    ''' <summary>
    ''' Maps entries by trimmed id, case-insensitively, skipping null entries and blank ids; a
    ''' repeated id keeps the last one. The values are clones, so the merge can replace or drop them
    ''' without touching the payload's own list.
    ''' </summary>
    Private Shared Function BuildEntryMap(entries As IEnumerable(Of Models.NoteItemPayload)) As Dictionary(Of String, Models.NoteItemPayload)
        Dim result As New Dictionary(Of String, Models.NoteItemPayload)(StringComparer.OrdinalIgnoreCase)

        If entries Is Nothing Then
            Return result
        End If

        For Each entry In entries
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.Id) Then
                Continue For
            End If

            result(entry.Id.Trim()) = CloneEntry(entry)
        Next

        Return result
    End Function

    Private Shared Function BuildTombstoneMap(tombstones As IEnumerable(Of Models.VaultItemTombstonePayload)) As Dictionary(Of String, Models.VaultItemTombstonePayload)
        Dim result As New Dictionary(Of String, Models.VaultItemTombstonePayload)(StringComparer.OrdinalIgnoreCase)

        If tombstones Is Nothing Then
            Return result
        End If

        For Each tombstone In tombstones
            If tombstone Is Nothing OrElse String.IsNullOrWhiteSpace(tombstone.Id) Then
                Continue For
            End If

            result(tombstone.Id.Trim()) = CloneTombstone(tombstone)
        Next

        Return result
    End Function

    Private Shared Function BuildAreaMap(areas As IEnumerable(Of Models.VaultAreaDefinition)) As Dictionary(Of String, Models.VaultAreaDefinition)
        Dim result As New Dictionary(Of String, Models.VaultAreaDefinition)(StringComparer.OrdinalIgnoreCase)

        If areas Is Nothing Then
            Return result
        End If

        For Each area In areas
            If area Is Nothing OrElse String.IsNullOrWhiteSpace(area.Id) Then
                Continue For
            End If

            result(area.Id.Trim()) = CloneArea(area)
        Next

        Return result
    End Function

    Private Shared Function BuildCategoryMap(categories As IEnumerable(Of Models.VaultCategoryDefinition)) As Dictionary(Of String, Models.VaultCategoryDefinition)
        Dim result As New Dictionary(Of String, Models.VaultCategoryDefinition)(StringComparer.OrdinalIgnoreCase)

        If categories Is Nothing Then
            Return result
        End If

        For Each category In categories
            If category Is Nothing OrElse String.IsNullOrWhiteSpace(category.Id) Then
                Continue For
            End If

            result(category.Id.Trim()) = CloneCategory(category)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Name index for MergeAreas. The first area per normalized name wins and later duplicates are
    ''' ignored, whereas in BuildAreaMap the last duplicate id wins.
    ''' </summary>
    Private Shared Function BuildAreaNameMap(areas As IEnumerable(Of Models.VaultAreaDefinition)) As Dictionary(Of String, Models.VaultAreaDefinition)
        Dim result As New Dictionary(Of String, Models.VaultAreaDefinition)(StringComparer.OrdinalIgnoreCase)

        If areas Is Nothing Then
            Return result
        End If

        For Each area In areas
            If area Is Nothing Then
                Continue For
            End If

            Dim key = NormalizeStructureName(area.Name)
            If String.IsNullOrWhiteSpace(key) OrElse result.ContainsKey(key) Then
                Continue For
            End If

            result(key) = area
        Next

        Return result
    End Function

    ''' <summary>
    ''' Key index for MergeCategories, built the same way as BuildAreaNameMap: the first category
    ''' per "AREAID|NAME" key wins, and categories without a usable key are skipped.
    ''' </summary>
    Private Shared Function BuildCategoryKeyMap(categories As IEnumerable(Of Models.VaultCategoryDefinition)) As Dictionary(Of String, Models.VaultCategoryDefinition)
        Dim result As New Dictionary(Of String, Models.VaultCategoryDefinition)(StringComparer.OrdinalIgnoreCase)

        If categories Is Nothing Then
            Return result
        End If

        For Each category In categories
            If category Is Nothing Then
                Continue For
            End If

            Dim key = BuildCategoryNameKey(category.AreaId, category.Name)
            If String.IsNullOrWhiteSpace(key) OrElse result.ContainsKey(key) Then
                Continue For
            End If

            result(key) = category
        Next

        Return result
    End Function

    Private Shared Function NormalizeStructureName(value As String) As String
        Return If(value, String.Empty).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Returns "" when either part is blank, and callers treat "" as no key. The area id is part of
    ''' the key so that equal names in different areas do not collide.
    ''' </summary>
    Private Shared Function BuildCategoryNameKey(areaId As String, name As String) As String
        Dim normalizedAreaId = If(areaId, String.Empty).Trim().ToUpperInvariant()
        Dim normalizedName = NormalizeStructureName(name)

        If String.IsNullOrWhiteSpace(normalizedAreaId) OrElse String.IsNullOrWhiteSpace(normalizedName) Then
            Return String.Empty
        End If

        Return normalizedAreaId & "|" & normalizedName
    End Function

    ''' <summary>
    ''' Rewrites every reference to oldAreaId in categories, entries and
    ''' Settings.PreferredAreaFilterId to the trimmed newAreaId, comparing trimmed values
    ''' case-insensitively. Does nothing when either id is blank or the two are equal ignoring case.
    ''' </summary>
    Private Shared Sub RemapAreaReferences(vault As Models.NotesVaultPayload, oldAreaId As String, newAreaId As String)
        If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldAreaId) OrElse
           String.IsNullOrWhiteSpace(newAreaId) OrElse
           String.Equals(oldAreaId.Trim(), newAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If vault.Categories IsNot Nothing Then
            For Each category In vault.Categories
                If category IsNot Nothing AndAlso
                   String.Equals(If(category.AreaId, String.Empty).Trim(), oldAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    category.AreaId = newAreaId.Trim()
                End If
            Next
        End If

        If vault.Entries IsNot Nothing Then
            For Each entry In vault.Entries
                If entry IsNot Nothing AndAlso
                   String.Equals(If(entry.AreaId, String.Empty).Trim(), oldAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    entry.AreaId = newAreaId.Trim()
                End If
            Next
        End If

        If vault.Settings IsNot Nothing AndAlso
           String.Equals(If(vault.Settings.PreferredAreaFilterId, String.Empty).Trim(), oldAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
            vault.Settings.PreferredAreaFilterId = newAreaId.Trim()
        End If
    End Sub

    ''' <summary>
    ''' Entry-only counterpart of RemapAreaReferences for category ids, with the same guards.
    ''' </summary>
    Private Shared Sub RemapCategoryReferences(vault As Models.NotesVaultPayload, oldCategoryId As String, newCategoryId As String)
        If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldCategoryId) OrElse
           String.IsNullOrWhiteSpace(newCategoryId) OrElse
           String.Equals(oldCategoryId.Trim(), newCategoryId.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If vault.Entries Is Nothing Then
            Return
        End If

        For Each entry In vault.Entries
            If entry IsNot Nothing AndAlso
               String.Equals(If(entry.CategoryId, String.Empty).Trim(), oldCategoryId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                entry.CategoryId = newCategoryId.Trim()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces only the first matching id, in place, so the renamed item keeps its position in the
    ''' rebuilt list.
    ''' </summary>
    Private Shared Sub ReplaceOrderId(order As IList(Of String), oldId As String, newId As String)
        If order Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldId) OrElse
           String.IsNullOrWhiteSpace(newId) Then
            Return
        End If

        For index = 0 To order.Count - 1
            If String.Equals(If(order(index), String.Empty).Trim(), oldId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                order(index) = newId.Trim()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rewrite as RemapAreaReferences for categories and entries, but it leaves
    ''' Settings.PreferredAreaFilterId untouched.
    ''' </summary>
    Private Shared Sub RemapOnlineAreaReferences(vault As Models.NotesVaultPayload, oldAreaId As String, newAreaId As String)
        If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldAreaId) OrElse
           String.IsNullOrWhiteSpace(newAreaId) OrElse
           String.Equals(oldAreaId.Trim(), newAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If vault.Categories IsNot Nothing Then
            For Each category In vault.Categories
                If category IsNot Nothing AndAlso
                   String.Equals(If(category.AreaId, String.Empty).Trim(), oldAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    category.AreaId = newAreaId.Trim()
                End If
            Next
        End If

        If vault.Entries IsNot Nothing Then
            For Each entry In vault.Entries
                If entry IsNot Nothing AndAlso
                   String.Equals(If(entry.AreaId, String.Empty).Trim(), oldAreaId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    entry.AreaId = newAreaId.Trim()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same rewrite as RemapCategoryReferences: each entry's CategoryId is changed from the old id
    ''' to the new one.
    ''' </summary>
    Private Shared Sub RemapOnlineCategoryReferences(vault As Models.NotesVaultPayload, oldCategoryId As String, newCategoryId As String)
        If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldCategoryId) OrElse
           String.IsNullOrWhiteSpace(newCategoryId) OrElse
           String.Equals(oldCategoryId.Trim(), newCategoryId.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If vault.Entries Is Nothing Then
            Return
        End If

        For Each entry In vault.Entries
            If entry IsNot Nothing AndAlso
               String.Equals(If(entry.CategoryId, String.Empty).Trim(), oldCategoryId.Trim(), StringComparison.OrdinalIgnoreCase) Then
                entry.CategoryId = newCategoryId.Trim()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Captures trimmed entry ids in list order, skipping null items and blank ids. Duplicates are
    ''' kept here and filtered out during the rebuild.
    ''' </summary>
    Private Shared Function GetEntryOrder(entries As IEnumerable(Of Models.NoteItemPayload)) As List(Of String)
        If entries Is Nothing Then
            Return New List(Of String)()
        End If

        Return entries.
            Where(Function(entry) entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.Id)).
            Select(Function(entry) entry.Id.Trim()).
            ToList()
    End Function

    Private Shared Function GetTombstoneOrder(tombstones As IEnumerable(Of Models.VaultItemTombstonePayload)) As List(Of String)
        If tombstones Is Nothing Then
            Return New List(Of String)()
        End If

        Return tombstones.
            Where(Function(tombstone) tombstone IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tombstone.Id)).
            Select(Function(tombstone) tombstone.Id.Trim()).
            ToList()
    End Function

    ''' <summary>
    ''' First emits map items in the captured order, skipping ids that are no longer in the map and
    ''' ids already emitted. Then it appends the remaining items, which came from online, sorted by
    ''' title case-insensitively. Example: order [A, B, C] and map {A, C, D "Alpha", E "Beta"} give
    ''' A, C, D, E. Items are cloned again, so the returned list shares no objects with the map.
    ''' </summary>
    Private Shared Function RebuildEntriesPreservingLocalOrder(order As IEnumerable(Of String),
                                                               map As Dictionary(Of String, Models.NoteItemPayload)) As List(Of Models.NoteItemPayload)
        Dim result As New List(Of Models.NoteItemPayload)()
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If order IsNot Nothing Then
            For Each id In order
                If String.IsNullOrWhiteSpace(id) OrElse used.Contains(id) Then
                    Continue For
                End If

                Dim entry As Models.NoteItemPayload = Nothing

                If map.TryGetValue(id, entry) Then
                    result.Add(CloneEntry(entry))
                    used.Add(id)
                End If
            Next
        End If

        For Each entry In map.Values.OrderBy(Function(item) If(item.Title, String.Empty), StringComparer.OrdinalIgnoreCase)
            If entry Is Nothing OrElse
               String.IsNullOrWhiteSpace(entry.Id) OrElse
               used.Contains(entry.Id) Then
                Continue For
            End If

            result.Add(CloneEntry(entry))
            used.Add(entry.Id)
        Next

        Return result
    End Function

    Private Shared Function RebuildTombstonesPreservingLocalOrder(order As IEnumerable(Of String),
                                                                  map As Dictionary(Of String, Models.VaultItemTombstonePayload)) As List(Of Models.VaultItemTombstonePayload)
        Dim result As New List(Of Models.VaultItemTombstonePayload)()
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If order IsNot Nothing Then
            For Each id In order
                If String.IsNullOrWhiteSpace(id) OrElse used.Contains(id) Then
                    Continue For
                End If

                Dim tombstone As Models.VaultItemTombstonePayload = Nothing

                If map.TryGetValue(id, tombstone) Then
                    result.Add(CloneTombstone(tombstone))
                    used.Add(id)
                End If
            Next
        End If

        ' New tombstones are appended with the oldest deletion first.
        For Each tombstone In map.Values.OrderBy(Function(item) NormalizeUtc(item.DeletedAtUtc))
            If tombstone Is Nothing OrElse
               String.IsNullOrWhiteSpace(tombstone.Id) OrElse
               used.Contains(tombstone.Id) Then
                Continue For
            End If

            result.Add(CloneTombstone(tombstone))
            used.Add(tombstone.Id)
        Next

        Return result
    End Function


    Private Shared Function RebuildAreasPreservingLocalOrder(order As IEnumerable(Of String),
                                                             map As Dictionary(Of String, Models.VaultAreaDefinition)) As List(Of Models.VaultAreaDefinition)
        Dim result As New List(Of Models.VaultAreaDefinition)()
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If order IsNot Nothing Then
            For Each id In order
                If String.IsNullOrWhiteSpace(id) OrElse used.Contains(id) Then
                    Continue For
                End If

                Dim area As Models.VaultAreaDefinition = Nothing

                If map.TryGetValue(id, area) Then
                    result.Add(CloneArea(area))
                    used.Add(id)
                End If
            Next
        End If

        ' New areas are appended by SortOrder, then by name case-insensitively. The category
        ' rebuild below uses the same ordering.
        For Each area In map.Values.OrderBy(Function(item) item.SortOrder).ThenBy(Function(item) If(item.Name, String.Empty), StringComparer.OrdinalIgnoreCase)
            If area Is Nothing OrElse
               String.IsNullOrWhiteSpace(area.Id) OrElse
               used.Contains(area.Id) Then
                Continue For
            End If

            result.Add(CloneArea(area))
            used.Add(area.Id)
        Next

        Return result
    End Function

    Private Shared Function RebuildCategoriesPreservingLocalOrder(order As IEnumerable(Of String),
                                                                  map As Dictionary(Of String, Models.VaultCategoryDefinition)) As List(Of Models.VaultCategoryDefinition)
        Dim result As New List(Of Models.VaultCategoryDefinition)()
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If order IsNot Nothing Then
            For Each id In order
                If String.IsNullOrWhiteSpace(id) OrElse used.Contains(id) Then
                    Continue For
                End If

                Dim category As Models.VaultCategoryDefinition = Nothing

                If map.TryGetValue(id, category) Then
                    result.Add(CloneCategory(category))
                    used.Add(id)
                End If
            Next
        End If

        For Each category In map.Values.OrderBy(Function(item) item.SortOrder).ThenBy(Function(item) If(item.Name, String.Empty), StringComparer.OrdinalIgnoreCase)
            If category Is Nothing OrElse
               String.IsNullOrWhiteSpace(category.Id) OrElse
               used.Contains(category.Id) Then
                Continue For
            End If

            result.Add(CloneCategory(category))
            used.Add(category.Id)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Copies an entry with a trimmed id, null strings turned into "", ItemType defaulting to
    ''' "Notes" and timestamps passed through NormalizeUtc. The content bytes go into a new array,
    ''' so later changes to the source's content do not reach the clone.
    ''' </summary>
    Private Shared Function CloneEntry(source As Models.NoteItemPayload) As Models.NoteItemPayload
        If source Is Nothing Then
            Return Nothing
        End If

        Return New Models.NoteItemPayload() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .ItemType = If(source.ItemType, "Notes"),
            .AreaId = If(source.AreaId, String.Empty),
            .AreaNameSnapshot = If(source.AreaNameSnapshot, String.Empty),
            .CategoryId = If(source.CategoryId, String.Empty),
            .CategoryNameSnapshot = If(source.CategoryNameSnapshot, String.Empty),
            .Title = If(source.Title, String.Empty),
            .ContentUtf8 = CloneBytes(source.ContentUtf8),
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Copies a tombstone with the same id trimming, "Notes" default and NormalizeUtc handling as
    ''' CloneEntry.
    ''' </summary>
    Private Shared Function CloneTombstone(source As Models.VaultItemTombstonePayload) As Models.VaultItemTombstonePayload
        If source Is Nothing Then
            Return Nothing
        End If

        Return New Models.VaultItemTombstonePayload() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .ItemType = If(source.ItemType, "Notes"),
            .DeletedAtUtc = NormalizeUtc(source.DeletedAtUtc),
            .SourceUpdatedAtUtc = NormalizeUtc(source.SourceUpdatedAtUtc)
        }
    End Function

    Private Shared Function CloneArea(source As Models.VaultAreaDefinition) As Models.VaultAreaDefinition
        If source Is Nothing Then
            Return Nothing
        End If

        Return New Models.VaultAreaDefinition() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .Name = If(source.Name, String.Empty),
            .IsActive = source.IsActive,
            .SortOrder = source.SortOrder,
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Used when the local area wins a name match: the result is the local content under the online
    ''' id.
    ''' </summary>
    Private Shared Function CloneAreaWithId(source As Models.VaultAreaDefinition, areaId As String) As Models.VaultAreaDefinition
        Dim result = CloneArea(source)

        If result IsNot Nothing Then
            result.Id = If(areaId, String.Empty).Trim()
        End If

        Return result
    End Function

    Private Shared Function CloneCategoryWithId(source As Models.VaultCategoryDefinition, categoryId As String) As Models.VaultCategoryDefinition
        Dim result = CloneCategory(source)

        If result IsNot Nothing Then
            result.Id = If(categoryId, String.Empty).Trim()
        End If

        Return result
    End Function

    Private Shared Function CloneCategory(source As Models.VaultCategoryDefinition) As Models.VaultCategoryDefinition
        If source Is Nothing Then
            Return Nothing
        End If

        Return New Models.VaultCategoryDefinition() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .AreaId = If(source.AreaId, String.Empty),
            .Name = If(source.Name, String.Empty),
            .IsActive = source.IsActive,
            .SortOrder = source.SortOrder,
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Null and empty both yield an empty array, so clones never carry null content.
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
    ''' DateTime.MinValue (Nothing) passes through unchanged. A Local value is converted, so 10:00
    ''' Local at UTC+2 becomes 08:00 Utc. Every merge comparison goes through this method, so values
    ''' of different kinds are compared on one scale.
    ''' </summary>
    Private Shared Function NormalizeUtc(value As DateTime) As DateTime
        If value = Nothing Then
            Return Nothing
        End If

        If value.Kind = DateTimeKind.Utc Then
            Return value
        End If

        If value.Kind = DateTimeKind.Local Then
            Return value.ToUniversalTime()
        End If

        ' An Unspecified value is taken to be UTC already and is only relabeled, with no shift.
        Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' Checks with FtpFileExists, creates the folder chain, uploads the local file and checks
    ''' again. The second check decides Success, so an upload that went through without the file
    ''' appearing is still reported as a failure.
    ''' </summary>
    Private Shared Function EnsureFtpVaultExists(storage As Models.StorageSettings,
                                                 onlineFileName As String,
                                                 localVaultFilePath As String) As NotesVaultOnlineEnsureResult
        Dim remoteFolder = NormalizeFtpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath = CombineFtpRemotePath(remoteFolder, onlineFileName)
        Dim remoteUri = BuildFtpUri(storage, remotePath)

        Dim result As New NotesVaultOnlineEnsureResult() With {
            .RemoteDisplayPath = remotePath
        }

        If FtpFileExists(storage, remoteUri) Then
            result.Success = True
            result.ExistsAlready = True
            result.Created = False
            result.Message = "Online-Datei ist bereits vorhanden."
            Return result
        End If

        ' Directory creation ignores errors at every level, so a real problem here surfaces only
        ' as an upload error.
        EnsureFtpDirectoryExists(storage, remoteFolder)
        UploadFtpFile(storage, remoteUri, localVaultFilePath)

        If Not FtpFileExists(storage, remoteUri) Then
            result.Success = False
            result.Message = "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
            Return result
        End If

        result.Success = True
        result.ExistsAlready = False
        result.Created = True
        result.Message = "Online-Datei wurde erstellt."
        Return result
    End Function

    ''' <summary>
    ''' FTP sync. If the remote file is missing, the local file is uploaded as the first online
    ''' vault and no merge takes place. Otherwise the file is downloaded to memory and merged into
    ''' the local file, and the saved local file is uploaded back when OnlineUploadRequired is True.
    ''' </summary>
    Private Shared Function SyncFtpVault(storage As Models.StorageSettings,
                                         onlineFileName As String,
                                         localVaultFilePath As String,
                                         masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim remoteFolder = NormalizeFtpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath = CombineFtpRemotePath(remoteFolder, onlineFileName)
        Dim remoteUri = BuildFtpUri(storage, remotePath)

        If Not FtpFileExists(storage, remoteUri) Then
            EnsureFtpDirectoryExists(storage, remoteFolder)
            UploadFtpFile(storage, remoteUri, localVaultFilePath)

            ' Success of the initial creation is whatever the follow-up existence check reports.
            Dim createdResult As New NotesVaultOnlineSyncResult() With {
                .Success = FtpFileExists(storage, remoteUri),
                .ExistsAlready = False,
                .Created = True,
                .RemoteDisplayPath = remotePath,
                .Message = "Online-Datei wurde initial erstellt."
            }

            If Not createdResult.Success Then
                createdResult.Message = "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
            End If

            Return createdResult
        End If

        Dim onlineBytes As Byte() = Nothing

        Try
            onlineBytes = DownloadFtpFileToBytes(storage, remoteUri)
            Dim mergeResult = MergeOnlineBytesIntoLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)

            ' Uploads the local file that the merge just saved, so the online copy becomes
            ' identical to the merged local vault. A failed merge, including a VaultId mismatch,
            ' uploads nothing.
            If mergeResult.Success AndAlso mergeResult.OnlineUploadRequired Then
                UploadFtpFile(storage, remoteUri, localVaultFilePath)
                mergeResult.OnlineUploaded = True
            End If

            Return mergeResult
        Finally
            ' Clears the downloaded ciphertext even when the merge or the upload throws.
            SecureZeroSafe(onlineBytes)
        End Try

    End Function

    ''' <summary>
    ''' FTP tombstone cleanup. The remote file must exist; its bytes go through
    ''' CleanupOnlineBytesAndLocalFile, and the local file is then uploaded if anything needs
    ''' pushing. If that upload throws, the local file is copied back from the cleanup backup and
    ''' Success becomes False.
    ''' </summary>
    Private Shared Function CleanupFtpTombstones(storage As Models.StorageSettings,
                                                 onlineFileName As String,
                                                 localVaultFilePath As String,
                                                 masterPasswordBytes As Byte()) As NotesVaultMaintenanceResult
        Dim remotePath = CombineFtpRemotePath(NormalizeFtpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
        Dim remoteUri = BuildFtpUri(storage, remotePath)

        Dim onlineBytes As Byte() = Nothing
        Dim result As NotesVaultMaintenanceResult = Nothing

        Try
            If Not FtpFileExists(storage, remoteUri) Then
                Return New NotesVaultMaintenanceResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-Vault wurde nicht gefunden. Löschhistorie wurde nicht bereinigt."
                }
            End If

            onlineBytes = DownloadFtpFileToBytes(storage, remoteUri)
            result = CleanupOnlineBytesAndLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)

            ' No upload when the cleanup failed, or when neither the merge nor the cleanup
            ' produced anything to push.
            If result Is Nothing OrElse
               Not result.Success OrElse
               (Not result.OnlineUploadRequired AndAlso result.CleanedTombstoneCount <= 0) Then
                Return result
            End If

            Try
                UploadFtpFile(storage, remoteUri, localVaultFilePath)
                result.OnlineUploaded = True

                If result.CleanedTombstoneCount > 0 Then
                    result.Message = "Löschhistorie lokal und online bereinigt: " &
                                     result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                                     " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                Else
                    result.Message = "Online-Stand nach vorherigem Abgleich aktualisiert. Löschhistorie war bereits leer."
                End If

            Catch uploadEx As Exception
                ' Restores the merged, pre-cleanup local file, which undoes the tombstone purge
                ' and the generation increment. With an empty LocalBackupPath, as when there were
                ' no tombstones, nothing is restored.
                RestoreLocalFromBackupSafe(localVaultFilePath, result.LocalBackupPath)

                result.Success = False
                result.Message = "Online-Upload der bereinigten Vault ist fehlgeschlagen. Die lokale Vault-Datei wurde aus der Sicherung wiederhergestellt: " & uploadEx.Message
            End Try

            Return result
        Finally
            SecureZeroSafe(onlineBytes)
        End Try

    End Function

    ''' <summary>
    ''' Downloads the existing FTP vault into memory and hands it to AdoptOnlineBytesAsLocalFile. A
    ''' missing remote file is reported without touching local data.
    ''' </summary>
    Private Shared Function AdoptFtpVaultAsLocal(storage As Models.StorageSettings,
                                                 onlineFileName As String,
                                                 localVaultFilePath As String,
                                                 masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim remotePath = CombineFtpRemotePath(NormalizeFtpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
        Dim remoteUri = BuildFtpUri(storage, remotePath)
        Dim onlineBytes As Byte() = Nothing

        Try
            If Not FtpFileExists(storage, remoteUri) Then
                Return New NotesVaultOnlineSyncResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-Tresor wurde nicht gefunden."
                }
            End If

            onlineBytes = DownloadFtpFileToBytes(storage, remoteUri)
            Return AdoptOnlineBytesAsLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)
        Finally
            SecureZeroSafe(onlineBytes)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new FtpWebRequest for each operation, with user and password credentials, binary
    ''' passive transfers and no kept-alive connection.
    ''' </summary>
    Private Shared Function CreateFtpRequest(storage As Models.StorageSettings, uri As Uri, method As String) As FtpWebRequest
        Dim request = DirectCast(WebRequest.Create(uri), FtpWebRequest)

        request.Method = method
        request.Credentials = New NetworkCredential(storage.OnlineUserName, If(storage.OnlinePassword, String.Empty))

        ' TLS is used only for the protocol "FTPS", trimmed and in any case. "FTP" and an empty
        ' value connect in plain text.
        request.EnableSsl = String.Equals(
            If(storage.OnlineProtocol, String.Empty).Trim(),
            "FTPS",
            StringComparison.OrdinalIgnoreCase)

        request.UseBinary = True
        request.UsePassive = True
        request.KeepAlive = False
        ' 30000 ms, which is 30 seconds, for the request and for each read or write on the data
        ' stream.
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000

        Return request
    End Function

    ''' <summary>
    ''' Uses the SIZE command as an existence probe. Status 550 (file unavailable) means the file is
    ''' absent and returns False. Any other failure, such as a login or network error, is rethrown
    ''' so it is not mistaken for a missing file.
    ''' </summary>
    Private Shared Function FtpFileExists(storage As Models.StorageSettings, remoteFileUri As Uri) As Boolean
        Dim request = CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.GetFileSize)

        Try
            Using response = DirectCast(request.GetResponse(), FtpWebResponse)
                Return True
            End Using
        Catch ex As WebException
            Dim ftpResponse = TryCast(ex.Response, FtpWebResponse)

            If ftpResponse IsNot Nothing AndAlso
               ftpResponse.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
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
    ''' Sends MKD for each level from the root down, so "/a/b" gives "/a" and then "/a/b".
    ''' WebExceptions are ignored at every level, because MKD also fails for a folder that already
    ''' exists; a real failure shows up later when the upload fails.
    ''' </summary>
    Private Shared Sub EnsureFtpDirectoryExists(storage As Models.StorageSettings, remoteFolder As String)
        Dim normalizedFolder = NormalizeFtpRemoteFolder(remoteFolder)

        If normalizedFolder = "/" Then
            Return
        End If

        Dim currentPath = "/"

        For Each part In normalizedFolder.Split("/"c).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
            currentPath = CombineFtpRemotePath(currentPath, part)
            Dim uri = BuildFtpUri(storage, currentPath)

            Try
                Dim request = CreateFtpRequest(storage, uri, WebRequestMethods.Ftp.MakeDirectory)
                Using response = DirectCast(request.GetResponse(), FtpWebResponse)
                End Using
            Catch ex As WebException
                ' Ordner existiert evtl. bereits.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Streams the local file to the server, with ContentLength set from the file size. The closing
    ''' GetResponse completes the transfer and raises any error the server reports.
    ''' </summary>
    Private Shared Sub UploadFtpFile(storage As Models.StorageSettings, remoteFileUri As Uri, localVaultFilePath As String)
        Dim request = CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.UploadFile)

        Using source = File.OpenRead(localVaultFilePath)
            request.ContentLength = source.Length

            Using requestStream = request.GetRequestStream()
                source.CopyTo(requestStream)
            End Using
        End Using

        Using response = DirectCast(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the whole download into memory through ReadStreamToLimitedBytes, which enforces the 64
    ''' MiB cap while reading.
    ''' </summary>
    Private Shared Function DownloadFtpFileToBytes(storage As Models.StorageSettings, remoteFileUri As Uri) As Byte()
        Dim request = CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.DownloadFile)

        Using response = DirectCast(request.GetResponse(), FtpWebResponse)
            Using responseStream = response.GetResponseStream()
                If responseStream Is Nothing Then
                    Throw New IOException("Online-Datei konnte nicht als Stream gelesen werden.")
                End If

                Return ReadStreamToLimitedBytes(responseStream)
            End Using
        End Using

    End Function

    Private Shared Function BuildFtpUri(storage As Models.StorageSettings, remotePath As String) As Uri
        Dim escapedPath = EscapeFtpRemotePath(remotePath)
        Dim baseUri = "ftp://" & storage.OnlineHost.Trim() & ":" & storage.OnlinePort.ToString(CultureInfo.InvariantCulture) & escapedPath

        Return New Uri(baseUri)
    End Function

    ''' <summary>
    ''' SFTP counterpart of EnsureFtpVaultExists: connect, check, create missing folders, upload
    ''' with overwriting allowed, then confirm. The Finally block disconnects and disposes the
    ''' client on every path.
    ''' </summary>
    Private Shared Function EnsureSftpVaultExists(storage As Models.StorageSettings,
                                                  onlineFileName As String,
                                                  localVaultFilePath As String) As NotesVaultOnlineEnsureResult
        Dim remoteFolder = NormalizeSftpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath = CombineSftpRemotePath(remoteFolder, onlineFileName)

        Dim result As New NotesVaultOnlineEnsureResult() With {
            .RemoteDisplayPath = remotePath
        }

        ' Declared as Object because SSH.NET is used only through reflection. Every call goes
        ' through InvokeObject or InvokeFunction by method name.
        Dim client As Object = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If CBool(InvokeFunction(client, "Exists", remotePath)) Then
                result.Success = True
                result.ExistsAlready = True
                result.Created = False
                result.Message = "Online-Datei ist bereits vorhanden."
                Return result
            End If

            EnsureSftpDirectoryExists(client, remoteFolder)

            Using localStream = File.OpenRead(localVaultFilePath)
                ' The arguments match SSH.NET's UploadFile(Stream, String, Boolean canOverride),
                ' and True allows an existing file to be overwritten.
                InvokeObject(client, "UploadFile", localStream, remotePath, True)
            End Using

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                result.Success = False
                result.Message = "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
                Return result
            End If

            result.Success = True
            result.ExistsAlready = False
            result.Created = True
            result.Message = "Online-Datei wurde erstellt."
            Return result
        Finally
            DisposeSftpClient(client)
        End Try
    End Function


    ''' <summary>
    ''' SFTP sync with the same flow as SyncFtpVault. One connection serves the existence check, the
    ''' download and the upload after the merge.
    ''' </summary>
    Private Shared Function SyncSftpVault(storage As Models.StorageSettings,
                                          onlineFileName As String,
                                          localVaultFilePath As String,
                                          masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim remoteFolder = NormalizeSftpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath = CombineSftpRemotePath(remoteFolder, onlineFileName)
        Dim client As Object = Nothing
        Dim onlineBytes As Byte() = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                EnsureSftpDirectoryExists(client, remoteFolder)

                Using localStream = File.OpenRead(localVaultFilePath)

                    InvokeObject(client, "UploadFile", localStream, remotePath, True)
                End Using
                Dim createdResult As New NotesVaultOnlineSyncResult With {
                    .Success = CBool(InvokeFunction(client, "Exists", remotePath)),
                    .ExistsAlready = False,
                    .Created = True,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-Datei wurde initial erstellt."
                }

                If Not createdResult.Success Then
                    createdResult.Message = "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
                End If

                Return createdResult
            End If
            ' The download goes into a MemoryStream. ToLimitedByteArray rejects an empty or
            ' oversized result only after the whole download, whereas the FTP path stops while
            ' reading.
            Using memoryStream = New MemoryStream()
                InvokeObject(client, "DownloadFile", remotePath, memoryStream)
                onlineBytes = ToLimitedByteArray(memoryStream)
            End Using
            Dim result = MergeOnlineBytesIntoLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)
            ' Same upload rule as FTP: the file is uploaded only after a successful merge that
            ' requires it.
            If result.Success AndAlso result.OnlineUploadRequired Then
                Using localStream2 = File.OpenRead(localVaultFilePath)
                    InvokeObject(client, "UploadFile", localStream2, remotePath, True)
                End Using
                result.OnlineUploaded = True
            End If
            Return result
        Finally
            SecureZeroSafe(onlineBytes)
            DisposeSftpClient(client)
        End Try
    End Function


    ''' <summary>
    ''' SFTP counterpart of CleanupFtpTombstones, with the same result handling, upload rule and
    ''' restore on upload failure.
    ''' </summary>
    Private Shared Function CleanupSftpTombstones(storage As Models.StorageSettings,
                                                  onlineFileName As String,
                                                  localVaultFilePath As String,
                                                  masterPasswordBytes As Byte()) As NotesVaultMaintenanceResult
        Dim remotePath = CombineSftpRemotePath(NormalizeSftpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
        Dim client As Object = Nothing
        Dim onlineBytes As Byte() = Nothing
        Dim result As NotesVaultMaintenanceResult = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                Return New NotesVaultMaintenanceResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-Vault wurde nicht gefunden. Löschhistorie wurde nicht bereinigt."
                }
            End If

            Using memoryStream = New MemoryStream()
                InvokeObject(client, "DownloadFile", remotePath, memoryStream)
                onlineBytes = ToLimitedByteArray(memoryStream)
            End Using

            result = CleanupOnlineBytesAndLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)

            If result Is Nothing OrElse
               Not result.Success OrElse
               (Not result.OnlineUploadRequired AndAlso result.CleanedTombstoneCount <= 0) Then
                Return result
            End If

            Try
                Using localStream = File.OpenRead(localVaultFilePath)
                    InvokeObject(client, "UploadFile", localStream, remotePath, True)
                End Using

                result.OnlineUploaded = True

                If result.CleanedTombstoneCount > 0 Then
                    result.Message = "Löschhistorie lokal und online bereinigt: " &
                                     result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                                     " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                Else
                    result.Message = "Online-Stand nach vorherigem Abgleich aktualisiert. Löschhistorie war bereits leer."
                End If

            Catch uploadEx As Exception
                RestoreLocalFromBackupSafe(localVaultFilePath, result.LocalBackupPath)

                result.Success = False
                result.Message = "Online-Upload der bereinigten Vault ist fehlgeschlagen. Die lokale Vault-Datei wurde aus der Sicherung wiederhergestellt: " & uploadEx.Message
            End Try

            Return result
        Finally
            SecureZeroSafe(onlineBytes)
            DisposeSftpClient(client)
        End Try
    End Function

    ''' <summary>
    ''' SFTP counterpart of AdoptFtpVaultAsLocal.
    ''' </summary>
    Private Shared Function AdoptSftpVaultAsLocal(storage As Models.StorageSettings,
                                                  onlineFileName As String,
                                                  localVaultFilePath As String,
                                                  masterPasswordBytes As Byte()) As NotesVaultOnlineSyncResult
        Dim remotePath = CombineSftpRemotePath(NormalizeSftpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
        Dim client As Object = Nothing
        Dim onlineBytes As Byte() = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                Return New NotesVaultOnlineSyncResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-Tresor wurde nicht gefunden."
                }
            End If

            Using memoryStream = New MemoryStream()
                InvokeObject(client, "DownloadFile", remotePath, memoryStream)
                onlineBytes = ToLimitedByteArray(memoryStream)
            End Using

            Return AdoptOnlineBytesAsLocalFile(localVaultFilePath, onlineBytes, masterPasswordBytes, remotePath)
        Finally
            SecureZeroSafe(onlineBytes)
            DisposeSftpClient(client)
        End Try
    End Function

    ''' <summary>
    ''' Creates an SSH.NET SftpClient through reflection, so the library is needed at run time only
    ''' when SFTP is used. If it is absent, an InvalidOperationException explains what is missing.
    ''' The created client is passed with host and port to SftpHostKeyTrust.Attach, and the object
    ''' that call returns is used as the client.
    ''' </summary>
    Private Shared Function CreateSftpClient(storage As Models.StorageSettings) As Object
        Dim sftpClientType = ResolveType("Renci.SshNet.SftpClient, Renci.SshNet")
        If sftpClientType Is Nothing Then
            Throw New InvalidOperationException("SFTP benötigt das NuGet-Paket SSH.NET (Renci.SshNet).")
        End If

        Dim host = storage.OnlineHost.Trim()
        Dim port = storage.OnlinePort
        Dim username = storage.OnlineUserName.Trim()
        Dim password = If(storage.OnlinePassword, String.Empty)
        Dim keyPath = If(storage.SshPrivateKeyPath, String.Empty).Trim()

        ' Without a key path the client is built from host, port, user name and password.
        If String.IsNullOrWhiteSpace(keyPath) Then
            Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, New Object() {host, port, username, password}), host, port)
        End If

        ' With a key path, authentication uses the private key alone. Each of these SSH.NET types
        ' must resolve, or an InvalidOperationException is thrown before any connection is
        ' attempted.
        Dim privateKeyFileType = ResolveType("Renci.SshNet.PrivateKeyFile, Renci.SshNet")
        Dim privateKeyAuthMethodType = ResolveType("Renci.SshNet.PrivateKeyAuthenticationMethod, Renci.SshNet")
        Dim connectionInfoType = ResolveType("Renci.SshNet.ConnectionInfo, Renci.SshNet")
        Dim authMethodType = ResolveType("Renci.SshNet.AuthenticationMethod, Renci.SshNet")

        If privateKeyFileType Is Nothing OrElse
           privateKeyAuthMethodType Is Nothing OrElse
           connectionInfoType Is Nothing OrElse
           authMethodType Is Nothing Then
            Throw New InvalidOperationException("SSH.NET wurde gefunden, aber die benötigten SFTP-Typen konnten nicht geladen werden.")
        End If

        Dim keyFile As Object
        Dim passphrase = If(storage.SshPrivateKeyPassphrase, String.Empty)

        ' A blank passphrase selects the one-argument PrivateKeyFile constructor. Otherwise the
        ' passphrase is passed along to open the key file.
        If String.IsNullOrWhiteSpace(passphrase) Then
            keyFile = Activator.CreateInstance(privateKeyFileType, New Object() {keyPath})
        Else
            keyFile = Activator.CreateInstance(privateKeyFileType, New Object() {keyPath, passphrase})
        End If

        ' These constructors take arrays of a specific element type, so typed arrays are created
        ' with Array.CreateInstance instead of Object arrays.
        Dim keyFiles = Array.CreateInstance(privateKeyFileType, 1)
        keyFiles.SetValue(keyFile, 0)

        Dim keyAuth = Activator.CreateInstance(privateKeyAuthMethodType, New Object() {username, keyFiles})

        Dim authMethods = Array.CreateInstance(authMethodType, 1)
        authMethods.SetValue(keyAuth, 0)

        Dim connectionInfo = Activator.CreateInstance(connectionInfoType, New Object() {host, port, username, authMethods})
        Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, New Object() {connectionInfo}), host, port)
    End Function

    ''' <summary>
    ''' Creates missing folders level by level, checking Exists before each CreateDirectory and
    ''' skipping "." segments. Absolute folders are built up from "/" and relative ones from the
    ''' login directory. For example, "/a/b" gives "/a" and then "/a/b", while "a/b" gives "a" and
    ''' then "a/b".
    ''' </summary>
    Private Shared Sub EnsureSftpDirectoryExists(client As Object, remoteFolder As String)
        Dim normalizedFolder = NormalizeSftpRemoteFolder(remoteFolder)

        If normalizedFolder = "." OrElse normalizedFolder = "/" Then
            Return
        End If

        Dim currentPath = If(normalizedFolder.StartsWith("/", StringComparison.Ordinal), "/", String.Empty)

        For Each part In normalizedFolder.Split("/"c).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso value <> ".")

            If String.IsNullOrWhiteSpace(currentPath) OrElse currentPath = "/" Then
                currentPath = If(currentPath = "/", "/" & part, part)
            Else
                currentPath = currentPath & "/" & part
            End If

            If Not CBool(InvokeFunction(client, "Exists", currentPath)) Then
                InvokeObject(client, "CreateDirectory", currentPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Disconnect errors are ignored so Dispose still runs. The method is called from Finally
    ''' blocks after both successful and failed operations.
    ''' </summary>
    Private Shared Sub DisposeSftpClient(client As Object)
        If client Is Nothing Then
            Return
        End If

        Try
            InvokeObject(client, "Disconnect")
        Catch
        End Try

        Dim disposable = TryCast(client, IDisposable)
        If disposable IsNot Nothing Then
            disposable.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Copies the stream in 64 KiB blocks (buffer indices 0 to 65535). It throws as soon as the
    ''' running total exceeds MaxOnlineVaultBytes, so at most one block past the limit is read. An
    ''' empty stream yields an empty array.
    ''' </summary>
    Private Shared Function ReadStreamToLimitedBytes(source As Stream) As Byte()
        Using memoryStream = New MemoryStream()
            Dim buffer(65535) As Byte
            Dim total As Long = 0

            While True
                Dim read = source.Read(buffer, 0, buffer.Length)
                If read <= 0 Then
                    Exit While
                End If

                total += read

                If total > MaxOnlineVaultBytes Then
                    Throw New InvalidDataException("Online-Datei ist ungewöhnlich groß.")
                End If

                memoryStream.Write(buffer, 0, read)
            End While

            Return memoryStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Checks a finished in-memory download. A missing, empty or oversized stream throws
    ''' InvalidDataException, and the top-level Catch turns that into the result message.
    ''' </summary>
    Private Shared Function ToLimitedByteArray(memory As MemoryStream) As Byte()
        If memory Is Nothing Then
            Throw New InvalidDataException("Online-Datei konnte nicht in den RAM geladen werden.")
        End If

        If memory.Length <= 0 Then
            Throw New InvalidDataException("Online-Datei ist leer.")
        End If

        If memory.Length > MaxOnlineVaultBytes Then
            Throw New InvalidDataException("Online-Datei ist ungewöhnlich groß.")
        End If

        Return memory.ToArray()
    End Function
    ''' <summary>
    ''' Overwrites downloaded ciphertext with zeros once it is no longer needed. Null is allowed,
    ''' and any error is swallowed because the method runs inside Finally blocks.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(value As Byte())
        If value Is Nothing Then
            Return
        End If

        Try
            Array.Clear(value, 0, value.Length)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' FTP folders are always absolute: backslashes become slashes, a leading "/" is added and
    ''' trailing slashes are removed. Examples: "" gives "/", and "notes\sub/" gives "/notes/sub".
    ''' </summary>
    Private Shared Function NormalizeFtpRemoteFolder(value As String) As String
        Dim normalized = If(value, String.Empty).Trim().Replace("\"c, "/"c)

        If String.IsNullOrWhiteSpace(normalized) Then
            Return "/"
        End If

        If Not normalized.StartsWith("/", StringComparison.Ordinal) Then
            normalized = "/" & normalized
        End If

        If normalized.Length > 1 AndAlso normalized.EndsWith("/", StringComparison.Ordinal) Then
            normalized = normalized.TrimEnd("/"c)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' SFTP folders may be relative. A blank value becomes ".", meaning the login directory.
    ''' Backslashes become slashes, repeated slashes collapse, and trailing slashes are removed
    ''' unless the whole path is "/". Example: "home//u/vault/" gives "home/u/vault".
    ''' </summary>
    Private Shared Function NormalizeSftpRemoteFolder(value As String) As String
        Dim normalized = If(value, String.Empty).Trim().Replace("\"c, "/"c)

        If String.IsNullOrWhiteSpace(normalized) Then
            Return "."
        End If

        ' A loop is needed because a single Replace on "///" leaves "//".
        While normalized.Contains("//")
            normalized = normalized.Replace("//", "/")
        End While

        If normalized <> "/" Then
            normalized = normalized.TrimEnd("/"c)
        End If

        If String.IsNullOrWhiteSpace(normalized) Then
            Return "."
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Joins a folder and a file name with exactly one slash, dropping leading slashes from the
    ''' name. Example: "notes" and "/v.hnv" give "/notes/v.hnv".
    ''' </summary>
    Private Shared Function CombineFtpRemotePath(folder As String, name As String) As String
        Dim normalizedFolder = NormalizeFtpRemoteFolder(folder)
        Dim normalizedName = If(name, String.Empty).Trim().Replace("\"c, "/"c).TrimStart("/"c)

        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return normalizedFolder
        End If

        If normalizedFolder = "/" Then
            Return "/" & normalizedName
        End If

        Return normalizedFolder & "/" & normalizedName
    End Function

    ''' <summary>
    ''' Like CombineFtpRemotePath, but keeps relative paths: folder "." with "v.hnv" gives "v.hnv",
    ''' which SFTP resolves against the login directory.
    ''' </summary>
    Private Shared Function CombineSftpRemotePath(folder As String, name As String) As String
        Dim normalizedFolder = NormalizeSftpRemoteFolder(folder)
        Dim normalizedName = If(name, String.Empty).Trim().Replace("\"c, "/"c).TrimStart("/"c)

        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return normalizedFolder
        End If

        If normalizedFolder = "." Then
            Return normalizedName
        End If

        If normalizedFolder = "/" Then
            Return "/" & normalizedName
        End If

        Return normalizedFolder.TrimEnd("/"c) & "/" & normalizedName
    End Function

    ''' <summary>
    ''' Normalizes the path as absolute again, splits it into segments, drops empty ones and escapes
    ''' each with Uri.EscapeDataString. Spaces and "#" in names then survive in the ftp URI, while
    ''' "/" stays a separator.
    ''' </summary>
    Private Shared Function EscapeFtpRemotePath(remotePath As String) As String
        Dim escaped = CombineFtpRemotePath("/", If(remotePath, String.Empty)).
            Split("/"c).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            Select(Function(part) Uri.EscapeDataString(part))

        Return "/" & String.Join("/", escaped)
    End Function

    ''' <summary>
    ''' Tries the assembly-qualified name first. If that fails, it scans every assembly already
    ''' loaded in the AppDomain for the bare type name before the first comma. Returns Nothing when
    ''' nothing matches, and the callers turn that into an explanatory exception.
    ''' </summary>
    Private Shared Function ResolveType(assemblyQualifiedName As String) As Type
        Dim resolved = Type.GetType(assemblyQualifiedName, False)
        If resolved IsNot Nothing Then
            Return resolved
        End If

        Dim typeName = assemblyQualifiedName.Split(","c)(0)

        For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
            resolved = assembly.GetType(typeName, False)
            If resolved IsNot Nothing Then
                Return resolved
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound call of a public instance method by name with the given arguments. The runtime
    ''' binder picks the overload from the argument types.
    ''' </summary>
    Private Shared Sub InvokeObject(target As Object, methodName As String, ParamArray args() As Object)
        Try
            target.GetType().InvokeMember(
                methodName,
                Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.OptionalParamBinding,
                Nothing,
                target,
                args)

        Catch ex As Reflection.TargetInvocationException When ex.InnerException IsNot Nothing
            ' Reflection wraps exceptions in TargetInvocationException, so the inner exception is
            ' rethrown and callers and messages see the original error.
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same as InvokeObject but returns the method's result, such as the Boolean from Exists, which
    ''' callers convert with CBool.
    ''' </summary>
    Private Shared Function InvokeFunction(target As Object, methodName As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().InvokeMember(
                methodName,
                Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.OptionalParamBinding,
                Nothing,
                target,
                args)

        Catch ex As Reflection.TargetInvocationException When ex.InnerException IsNot Nothing
            Throw ex.InnerException
        End Try
    End Function
End Class
End Namespace
