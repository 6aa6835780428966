Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports WPFLernenUI.Heimdall.Models

Namespace Services
    Public NotInheritable Class PasswordVaultOnlineSyncService
        ''' <summary>
        ''' Upper bound for a downloaded online vault: 64 × 1024 × 1024 = 67,108,864 bytes. Both the
        ''' FTP stream reader and the SFTP memory check reject anything larger before the bytes
        ''' reach decryption. A file of exactly this size is still accepted.
        ''' </summary>
        Private Const MaxOnlineVaultBytes As Long = 64L * 1024L * 1024L

        ''' <summary>
        ''' All members are Shared, and this private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs a full two-way sync on a worker thread. The caller's master password array is
        ''' passed by reference, so it must stay intact until the returned task completes.
        ''' </summary>
        Public Shared Function SyncOnlineVaultAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As Task(Of PasswordVaultOnlineSyncResult)
            ' Task.Run moves the blocking network and file work off the calling thread.
            ' SyncOnlineVault turns exceptions into a result with Success False, so errors raised
            ' inside it come back as a result rather than as a faulted task.
            Return Task.Run(
            Function() SyncOnlineVault(
                storage,
                onlineFileName,
                localVaultFilePath,
                masterPasswordBytes))
        End Function

        ''' <summary>
        ''' Replaces the local working file with the encrypted online file after checking that the
        ''' online file opens with the master password. The previous local file is kept as a backup.
        ''' </summary>
        Public Shared Function AdoptOnlineVaultAsLocalAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As Task(Of PasswordVaultOnlineSyncResult)
            Return Task.Run(
            Function() AdoptOnlineVaultAsLocal(
                storage,
                onlineFileName,
                localVaultFilePath,
                masterPasswordBytes))
        End Function

        ''' <summary>
        ''' Merges local and online first, then clears the tombstone list locally and uploads the
        ''' result. The work runs on a worker thread, like the other public entry points.
        ''' </summary>
        Public Shared Function CleanupTombstonesOnlineAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As Task(Of PasswordVaultMaintenanceResult)
            Return Task.Run(
            Function() CleanupTombstonesOnline(
                storage,
                onlineFileName,
                localVaultFilePath,
                masterPasswordBytes))
        End Function

        ''' <summary>
        ''' Runs the same SyncOnlineVault as SyncOnlineVaultAsync, including saving the merged local
        ''' file and any upload. The sync result is returned typed as
        ''' PasswordVaultOnlineAnalysisResult.
        ''' </summary>
        Public Shared Function PrepareAndAnalyzeOnlineVaultAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As Task(Of PasswordVaultOnlineAnalysisResult)
            ' The explicit type argument sets the task's result type to
            ' PasswordVaultOnlineAnalysisResult, while the lambda still produces the
            ' PasswordVaultOnlineSyncResult from SyncOnlineVault.
            Return Task.Run(Of PasswordVaultOnlineAnalysisResult)(
            Function() SyncOnlineVault(
                storage,
                onlineFileName,
                localVaultFilePath,
                masterPasswordBytes))
        End Function

        ''' <summary>
        ''' Only makes sure a remote copy exists, uploading the local file when it is missing. It
        ''' needs no master password because nothing is decrypted.
        ''' </summary>
        Public Shared Function EnsureOnlineVaultExistsAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String) As Task(Of PasswordVaultOnlineEnsureResult)
            Return Task.Run(
            Function() EnsureOnlineVaultExists(
                storage,
                onlineFileName,
                localVaultFilePath))
        End Function

        ''' <summary>
        ''' Dispatcher for the sync path. It validates settings, requires a non-empty master
        ''' password, then picks the SFTP or FTP implementation from the trimmed, upper-cased
        ''' protocol. Every exception thrown inside the Try, including network errors from the
        ''' transport code, becomes Success False with the exception text as Message.
        ''' </summary>
        Private Shared Function SyncOnlineVault(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim result As New PasswordVaultOnlineSyncResult()

            Try
                Dim failureReason As String = Nothing

                If Not ValidateArguments(
                storage,
                onlineFileName,
                localVaultFilePath,
                failureReason) Then

                    result.Success = False
                    result.Message = failureReason

                    Return result
                End If

                ' A null or zero-length password array is rejected here, before any connection is
                ' opened, because both the merge and decryption need it.
                If masterPasswordBytes Is Nothing OrElse
               masterPasswordBytes.Length = 0 Then

                    result.Success = False
                    result.Message = "Masterpasswort der aktiven Sitzung fehlt."

                    Return result
                End If

                ' Normalising the protocol means " sftp " becomes "SFTP" and a null value becomes
                ' "". ValidateArguments applies the same normalisation, so both agree on which
                ' credentials are required.
                Dim protocol As String =
                If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

                ' An empty protocol falls into the FTP branch together with "FTP" and "FTPS". Any
                ' other text, for example "WEBDAV", ends in the unsupported-protocol result.
                Select Case protocol
                    Case "SFTP"
                        Return SyncSftpVault(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes)

                    ' Plain FTP and FTPS share one implementation. CreateFtpRequest later enables
                    ' SSL only when the raw protocol value is "FTPS".
                    Case "FTPS", "FTP", ""
                        Return SyncFtpVault(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes)

                    Case Else
                        result.Success = False
                        result.Message =
                        "Online-Protokoll wird nicht unterstützt: " & protocol

                        Return result
                End Select

            Catch ex As Exception
                ' Exceptions from the transport helpers (FtpWebRequest, reflected SSH.NET calls,
                ' file IO) land here. Only their message is kept.
                result.Success = False
                result.Message = ex.Message

                Return result
            End Try
        End Function

        ''' <summary>
        ''' Same validation and dispatch as SyncOnlineVault, but it routes to the adopt path, which
        ''' overwrites the local file with the online bytes instead of merging.
        ''' </summary>
        Private Shared Function AdoptOnlineVaultAsLocal(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim result As New PasswordVaultOnlineSyncResult()

            Try
                Dim failureReason As String = Nothing

                If Not ValidateArguments(
                storage,
                onlineFileName,
                localVaultFilePath,
                failureReason) Then

                    result.Success = False
                    result.Message = failureReason

                    Return result
                End If

                ' The password is still required for adoption, because AdoptOnlineBytesAsLocalFile
                ' decrypts the online bytes to check that they open and carry a VaultId before
                ' anything is written.
                If masterPasswordBytes Is Nothing OrElse
               masterPasswordBytes.Length = 0 Then

                    result.Success = False
                    result.Message = "Masterpasswort der aktiven Sitzung fehlt."

                    Return result
                End If

                Dim protocol As String =
                If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

                ' Protocol routing is identical to the sync dispatcher: "SFTP" goes to the SSH
                ' path; "FTP", "FTPS" and empty go to the FTP path.
                Select Case protocol
                    Case "SFTP"
                        Return AdoptSftpVaultAsLocal(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes)

                    Case "FTPS", "FTP", ""
                        Return AdoptFtpVaultAsLocal(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes)

                    Case Else
                        result.Success = False
                        result.Message =
                        "Online-Protokoll wird nicht unterstützt: " & protocol

                        Return result
                End Select

            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message

                Return result
            End Try
        End Function

        ''' <summary>
        ''' Dispatcher for tombstone cleanup. Like the other dispatchers, it validates arguments and
        ''' the password first and converts any exception into a failed
        ''' PasswordVaultMaintenanceResult.
        ''' </summary>
        Private Shared Function CleanupTombstonesOnline(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultMaintenanceResult
            ' The maintenance result type carries cleanup counters and backup path in addition to
            ' success and message.
            Dim result As New PasswordVaultMaintenanceResult()

            Try
                Dim failureReason As String = Nothing

                If Not ValidateArguments(
            storage,
            onlineFileName,
            localVaultFilePath,
            failureReason) Then

                    result.Success = False
                    result.Message = failureReason

                    Return result
                End If

                If masterPasswordBytes Is Nothing OrElse
           masterPasswordBytes.Length = 0 Then

                    result.Success = False
                    result.Message = "Masterpasswort der aktiven Sitzung fehlt."

                    Return result
                End If

                ' Normalised the same way as in the other dispatchers, so the same settings pick
                ' the same transport everywhere.
                Dim protocol As String =
            If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

                Select Case protocol
                    Case "SFTP"
                        Return CleanupSftpTombstones(
                    storage,
                    onlineFileName,
                    localVaultFilePath,
                    masterPasswordBytes)

                    Case "FTPS", "FTP", ""
                        Return CleanupFtpTombstones(
                    storage,
                    onlineFileName,
                    localVaultFilePath,
                    masterPasswordBytes)

                    Case Else
                        result.Success = False
                        result.Message =
                    "Online-Protokoll wird nicht unterstützt: " & protocol

                        Return result
                End Select

            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message

                Return result
            End Try
        End Function

        ''' <summary>
        ''' Dispatcher for the existence check. Unlike the other three, it does not test a master
        ''' password, since only the raw local file is uploaded when the remote one is missing.
        ''' </summary>
        Private Shared Function EnsureOnlineVaultExists(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String) As PasswordVaultOnlineEnsureResult
            ' Only Success, Message, ExistsAlready, Created and RemoteDisplayPath are filled on
            ' this path.
            Dim result As New PasswordVaultOnlineEnsureResult()

            Try
                Dim failureReason As String = Nothing

                If Not ValidateArguments(
                storage,
                onlineFileName,
                localVaultFilePath,
                failureReason) Then

                    result.Success = False
                    result.Message = failureReason

                    Return result
                End If

                Dim protocol As String =
                If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

                Select Case protocol
                    Case "SFTP"
                        Return EnsureSftpVaultExists(
                        storage,
                        onlineFileName,
                        localVaultFilePath)

                    Case "FTPS", "FTP", ""
                        Return EnsureFtpVaultExists(
                        storage,
                        onlineFileName,
                        localVaultFilePath)

                    Case Else
                        result.Success = False
                        result.Message =
                        "Online-Protokoll wird nicht unterstützt: " & protocol

                        Return result
                End Select

            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message

                Return result
            End Try
        End Function

        ''' <summary>
        ''' Checks, in a fixed order, the settings every transport needs and returns the first
        ''' failure as a message. The order decides which message the user sees when several things
        ''' are missing. Host and user name must be non-blank, and the port must be between 1 and
        ''' 65535. The remote file name must be set, and the local vault file must already exist on
        ''' disk.
        ''' </summary>
        Private Shared Function ValidateArguments(
        storage As StorageSettings,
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

            ' Port 0 or negative and anything above 65535 are refused. For example, 22 and 21
            ' pass, while 70000 fails here before any URI or client is built.
            If storage.OnlinePort <= 0 OrElse
           storage.OnlinePort > 65535 Then
                failureReason = "Online-Port ist ungültig."

                Return False
            End If

            If String.IsNullOrWhiteSpace(onlineFileName) Then
                failureReason = "Online-Dateiname fehlt."

                Return False
            End If

            ' The local file has to exist for every operation, including adoption, which later
            ' overwrites it. This is also the file that EnsureOnlineVaultExists and the initial
            ' upload send.
            If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse
           Not File.Exists(localVaultFilePath) Then
                failureReason = "Lokale Passwortdatei wurde nicht gefunden."

                Return False
            End If

            Dim protocol As String =
            If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

            ' SFTP accepts either a password or a private key file, because CreateSftpClient can
            ' authenticate with either. FTP and FTPS need a password, because CreateFtpRequest
            ' only sends NetworkCredential.
            If protocol = "SFTP" Then
                If String.IsNullOrWhiteSpace(storage.OnlinePassword) AndAlso
               String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) Then
                    failureReason = "Für SFTP fehlt Passwort oder SSH-Key."

                    Return False
                End If

                ' A key path that is set but points to no file fails here, instead of later inside
                ' the reflected PrivateKeyFile constructor.
                If Not String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) AndAlso
               Not File.Exists(storage.SshPrivateKeyPath) Then
                    failureReason = "SSH-Key-Datei wurde nicht gefunden."

                    Return False
                End If
            Else
                ' The empty-protocol case lands here too, so the default FTP route also requires a
                ' password.
                If String.IsNullOrWhiteSpace(storage.OnlinePassword) Then
                    failureReason = "Online-Passwort fehlt."

                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Decrypts the local file from disk and the downloaded online bytes with the same master
        ''' password, then merges online into the local payload and saves it. Both vaults must carry
        ''' the same non-empty VaultId, compared case-insensitively and after trimming. Otherwise
        ''' nothing is merged or written. The caller decides about uploading from
        ''' OnlineUploadRequired.
        ''' </summary>
        Private Shared Function MergeOnlineBytesIntoLocalFile(
    localVaultFilePath As String,
    onlineEncryptedBytes As Byte(),
    masterPasswordBytes As Byte(),
    remoteDisplayPath As String) As PasswordVaultOnlineSyncResult
            ' ExistsAlready is set up front because this method is only reached once a remote file
            ' was found and downloaded.
            Dim result As New PasswordVaultOnlineSyncResult() With {
        .ExistsAlready = True,
        .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
    }

            Dim localVault As PasswordVaultPayload = Nothing
            Dim onlineVault As PasswordVaultPayload = Nothing
            Dim failure As String = Nothing

            Try
                ' Local load comes first. If the local file cannot be decrypted, the online bytes
                ' are never opened.
                If Not PasswordVaultFileService.LoadVaultWithPassword(
            localVaultFilePath,
            masterPasswordBytes,
            localVault,
            failure) Then

                    result.Success = False
                    result.Message = "Lokaler Tresor konnte nicht gelesen werden: " & failure

                    Return result
                End If

                failure = Nothing

                ' failure is reset above so that a message left over from the local load cannot be
                ' appended to an online load error.
                If Not PasswordVaultFileService.LoadVaultWithPasswordFromBytes(
            onlineEncryptedBytes,
            masterPasswordBytes,
            onlineVault,
            failure) Then

                    result.Success = False
                    result.Message =
                "Online-Tresor konnte nicht aus dem RAM gelesen werden: " & failure

                    Return result
                End If

                ' VaultIds are trimmed and null becomes empty. For example, " Abc " and "ABC"
                ' count as equal, but an empty id on either side counts as a mismatch.
                Dim localVaultId As String =
            If(localVault.VaultId, String.Empty).Trim()

                Dim onlineVaultId As String =
            If(onlineVault.VaultId, String.Empty).Trim()

                result.LocalVaultId = localVaultId
                result.OnlineVaultId = onlineVaultId

                ' A mismatch sets IsVaultIdMismatch so the caller can offer adoption
                ' (AdoptOnlineVaultAsLocal) instead of a merge. Neither file is changed on this
                ' path.
                If String.IsNullOrWhiteSpace(localVaultId) OrElse
           String.IsNullOrWhiteSpace(onlineVaultId) OrElse
           Not String.Equals(
               localVaultId,
               onlineVaultId,
               StringComparison.OrdinalIgnoreCase) Then

                    result.Success = False
                    result.IsVaultIdMismatch = True
                    result.Message =
                "Online-Tresor vorhanden, aber VaultId passt nicht zum lokalen Tresor. Kein Abgleich."

                    Return result
                End If

                ' Null collections are replaced with empty lists before counting. Without this,
                ' the Count calls below and the map builders in MergeVaultPayload would meet null
                ' lists.
                NormalizeVaultCollections(localVault)
                NormalizeVaultCollections(onlineVault)

                ' These counts are taken before the merge, so they describe the two inputs. The
                ' Final counters filled by MergeVaultPayload describe the merged local vault.
                result.LocalEntryCount = localVault.Entries.Count
                result.OnlineEntryCount = onlineVault.Entries.Count
                result.LocalTombstoneCount = localVault.Tombstones.Count
                result.OnlineTombstoneCount = onlineVault.Tombstones.Count

                ' MergeVaultPayload returns True only when localVault was changed. Only then is
                ' the file re-encrypted and saved, so an unchanged local file keeps its bytes.
                If MergeVaultPayload(localVault, onlineVault, result) Then
                    failure = Nothing

                    If Not PasswordVaultFileService.SaveVaultWithPassword(
                localVaultFilePath,
                masterPasswordBytes,
                localVault,
                failure) Then

                        result.Success = False
                        result.Message =
                    "Gemergter lokaler Tresor konnte nicht gespeichert werden: " & failure

                        Return result
                    End If

                    result.LocalChanged = True
                End If

                ' OnlineChanged mirrors the upload flag. The caller uploads the whole local file,
                ' so the online copy becomes the merged state.
                result.OnlineChanged = result.OnlineUploadRequired

                result.Success = True
                result.Created = False
                result.Message = BuildSyncMessage(result)

                Return result

            Finally
                ' Runs on every exit path, including the early returns and exceptions propagating
                ' to the caller, so both decrypted payloads are handed to ClearSensitiveData.
                PasswordVaultFileService.ClearSensitiveData(localVault)
                PasswordVaultFileService.ClearSensitiveData(onlineVault)
            End Try
        End Function

        ''' <summary>
        ''' Validates that the online bytes open with the master password and carry a VaultId. It
        ''' then backs up the existing local file under a mismatch-backup name and writes the
        ''' still-encrypted online bytes unchanged to the local path. The payload is decrypted only
        ''' for the check; it is not re-encrypted or modified.
        ''' </summary>
        Private Shared Function AdoptOnlineBytesAsLocalFile(
    localVaultFilePath As String,
    onlineEncryptedBytes As Byte(),
    masterPasswordBytes As Byte(),
    remoteDisplayPath As String) As PasswordVaultOnlineSyncResult
            ' Success starts as False, so every early return below reports failure with only its
            ' message set.
            Dim result As New PasswordVaultOnlineSyncResult() With {
        .Success = False,
        .ExistsAlready = True,
        .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
    }

            Dim onlineVault As PasswordVaultPayload = Nothing
            Dim failure As String = Nothing

            Try
                If String.IsNullOrWhiteSpace(localVaultFilePath) Then
                    result.Message = "Lokaler Tresorpfad fehlt."

                    Return result
                End If

                ' The FTP download can return a zero-length array. It is caught here before
                ' decryption is attempted.
                If onlineEncryptedBytes Is Nothing OrElse
           onlineEncryptedBytes.Length = 0 Then
                    result.Message = "Online-Tresor konnte nicht gelesen werden."

                    Return result
                End If

                ' Decryption doubles as a password check: online bytes that do not open with the
                ' current master password are never written to disk.
                If Not PasswordVaultFileService.LoadVaultWithPasswordFromBytes(
            onlineEncryptedBytes,
            masterPasswordBytes,
            onlineVault,
            failure) Then

                    result.Message =
                "Online-Tresor konnte nicht aus dem RAM geprüft werden: " & failure

                    Return result
                End If

                NormalizeVaultCollections(onlineVault)

                Dim onlineVaultId As String =
            If(onlineVault.VaultId, String.Empty).Trim()

                ' A blank VaultId is refused, because a vault without one could never pass the
                ' VaultId comparison in later merges.
                If String.IsNullOrWhiteSpace(onlineVaultId) Then
                    result.Message = "Online-Tresor enthält keine gültige VaultId."

                    Return result
                End If

                result.OnlineVaultId = onlineVaultId
                result.OnlineEntryCount = onlineVault.Entries.Count
                result.OnlineTombstoneCount = onlineVault.Tombstones.Count
                result.FinalLocalEntryCount = onlineVault.Entries.Count
                result.FinalLocalTombstoneCount = onlineVault.Tombstones.Count

                ' Only builds a free backup path. The copy below happens only if the local file is
                ' actually present.
                Dim localMismatchBackupPath As String =
            CreateLocalMismatchBackup(localVaultFilePath)

                ' overwrite:=True is harmless here, because CreateLocalMismatchBackup already
                ' chose a name that did not exist. LocalBackupPath stays unset when there was no
                ' local file.
                If File.Exists(localVaultFilePath) Then
                    File.Copy(
                localVaultFilePath,
                localMismatchBackupPath,
                overwrite:=True)

                    result.LocalBackupPath = localMismatchBackupPath
                End If

                ' Creates the target folder, in case the local path points into a directory that
                ' does not exist yet. A bare file name has an empty directory part and is skipped.
                Dim directoryPath As String =
            Path.GetDirectoryName(localVaultFilePath)

                If Not String.IsNullOrWhiteSpace(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If

                ' The encrypted bytes are written exactly as downloaded. This is why
                ' SecureZeroSafe in the callers can clear the buffer afterwards without affecting
                ' the file.
                File.WriteAllBytes(
            localVaultFilePath,
            onlineEncryptedBytes)

                result.Success = True
                result.LocalChanged = True
                result.AdoptedOnlineAsLocal = True
                result.Message =
            "Online-Tresor wurde als lokale Arbeitsdatei eingebunden."

                Return result

            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message

                Return result
            Finally
                ' Only the decrypted online payload exists here. The encrypted buffer is cleared
                ' by the transport caller.
                PasswordVaultFileService.ClearSensitiveData(
            onlineVault)
            End Try
        End Function

        ''' <summary>
        ''' Tombstone cleanup in two phases. First the same VaultId check and merge as a normal
        ''' sync, so online changes are not lost, with the merged local file saved. Then, if
        ''' tombstones remain, the local file is backed up, the tombstone list is emptied,
        ''' CleanupGeneration is incremented and the file is saved again. Exceptions are not caught
        ''' here; they propagate through the transport method to CleanupTombstonesOnline.
        ''' </summary>
        Private Shared Function CleanupOnlineBytesAndLocalFile(
    localVaultFilePath As String,
    onlineEncryptedBytes As Byte(),
    masterPasswordBytes As Byte(),
    remoteDisplayPath As String) As PasswordVaultMaintenanceResult
            Dim result As New PasswordVaultMaintenanceResult() With {
        .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
    }

            Dim localVault As PasswordVaultPayload = Nothing
            Dim onlineVault As PasswordVaultPayload = Nothing
            Dim failure As String = Nothing

            Try
                ' Same load order as the sync merge: local from disk first, then the online bytes
                ' with the same password.
                If Not PasswordVaultFileService.LoadVaultWithPassword(
            localVaultFilePath,
            masterPasswordBytes,
            localVault,
            failure) Then

                    result.Success = False
                    result.Message = "Lokale Vault-Datei konnte nicht gelesen werden: " & failure

                    Return result
                End If

                failure = Nothing

                If Not PasswordVaultFileService.LoadVaultWithPasswordFromBytes(
            onlineEncryptedBytes,
            masterPasswordBytes,
            onlineVault,
            failure) Then

                    result.Success = False
                    result.Message =
                "Online-Vault konnte nicht aus dem RAM gelesen werden: " & failure

                    Return result
                End If

                Dim localVaultId As String = If(localVault.VaultId, String.Empty).Trim()
                Dim onlineVaultId As String = If(onlineVault.VaultId, String.Empty).Trim()

                result.LocalVaultId = localVaultId
                result.OnlineVaultId = onlineVaultId

                ' Cleanup is refused on a VaultId mismatch, because clearing tombstones for a
                ' different vault would then be uploaded over it.
                If String.IsNullOrWhiteSpace(localVaultId) OrElse
               String.IsNullOrWhiteSpace(onlineVaultId) OrElse
               Not String.Equals(localVaultId, onlineVaultId, StringComparison.OrdinalIgnoreCase) Then

                    result.Success = False
                    result.IsVaultIdMismatch = True
                    result.Message =
                "Online-Vault vorhanden, aber VaultId passt nicht zur lokalen Vault. " &
                "Löschhistorie wurde nicht bereinigt."

                    Return result
                End If

                NormalizeVaultCollections(localVault)
                NormalizeVaultCollections(onlineVault)

                ' A throwaway sync result collects the merge counters. Only its
                ' OnlineUploadRequired flag is carried into the maintenance result.
                Dim mergeSummary As New PasswordVaultOnlineSyncResult()
                Dim mergeChanged As Boolean =
            MergeVaultPayload(localVault, onlineVault, mergeSummary)

                ' Even if the cleanup itself finds nothing to remove, this flag makes the caller
                ' upload the merged state.
                result.OnlineUploadRequired = mergeSummary.OnlineUploadRequired
                If mergeSummary.OnlineUploadRequired Then
                    result.OnlineChanged = True
                End If

                ' The merged file is saved before the cleanup backup is taken, so the backup below
                ' contains the merged vault and not the pre-merge file.
                If mergeChanged Then
                    failure = Nothing

                    If Not PasswordVaultFileService.SaveVaultWithPassword(
                localVaultFilePath,
                masterPasswordBytes,
                localVault,
                failure) Then

                        result.Success = False
                        result.Message =
                    "Gemergte lokale Vault-Datei konnte vor der Bereinigung nicht gespeichert werden: " & failure

                        Return result
                    End If
                End If

                ' Normalised again because MergeVaultPayload replaced Entries and Tombstones with
                ' rebuilt lists. The counts below read from those lists.
                NormalizeVaultCollections(localVault)

                result.BeforeTombstoneCount = localVault.Tombstones.Count
                result.FinalEntryCount = localVault.Entries.Count

                ' Nothing to purge. This path returns Success without a backup, so LocalBackupPath
                ' stays empty. If the caller's later upload fails, RestoreLocalFromBackupSafe then
                ' finds no backup path and does nothing.
                If localVault.Tombstones.Count <= 0 Then
                    result.Success = True
                    result.Message = "Löschhistorie ist bereits leer."

                    If result.OnlineUploadRequired Then
                        result.Message &=
                    " Online-Stand wird nach dem vorherigen Abgleich aktualisiert."
                    End If

                    result.AfterTombstoneCount = 0

                    Return result
                End If

                ' The path comes from PasswordVaultMaintenanceService. File.Copy with
                ' overwrite:=False throws an IOException if that file already exists, so an
                ' existing backup is not replaced.
                Dim localBackupPath As String =
            PasswordVaultMaintenanceService.CreateCleanupBackupPath(localVaultFilePath)

                ' The backup must exist before the tombstones are cleared. Both a failed save
                ' below and a failed upload in the caller restore the local file from it.
                File.Copy(
            localVaultFilePath,
            localBackupPath,
            overwrite:=False)

                result.LocalBackupPath = localBackupPath

                ' Captured once, so the stored LastCleanupUtc and the value reported in the result
                ' are the same instant.
                Dim cleanupUtc As DateTime = DateTime.UtcNow

                localVault.Tombstones.Clear()
                ' Raising the generation is what stops the other side from bringing the purged
                ' tombstones back. In MergeVaultPayload, the side with the lower generation has
                ' its tombstones dropped. For example, local 3 vs online 2 means online tombstones
                ' are ignored on the next merge.
                localVault.CleanupGeneration = localVault.CleanupGeneration + 1
                localVault.LastCleanupUtc = cleanupUtc

                failure = Nothing

                If Not PasswordVaultFileService.SaveVaultWithPassword(
            localVaultFilePath,
            masterPasswordBytes,
            localVault,
            failure) Then

                    result.Success = False
                    result.Message =
                "Bereinigte lokale Vault-Datei konnte nicht gespeichert werden: " & failure

                    ' If the cleared vault cannot be saved, the file on disk is put back from the
                    ' backup, so it matches the merged state again.
                    RestoreLocalFromBackupSafe(
                localVaultFilePath,
                localBackupPath)

                    Return result
                End If

                result.Success = True
                result.LocalChanged = True
                result.OnlineChanged = True
                ' After a real cleanup, an upload is always requested, so the online copy gets the
                ' cleared tombstones and the higher generation.
                result.OnlineUploadRequired = True
                result.CleanedTombstoneCount = result.BeforeTombstoneCount
                result.AfterTombstoneCount = 0
                result.CleanupGeneration = localVault.CleanupGeneration
                result.LastCleanupUtc = localVault.LastCleanupUtc
                result.Message =
            "Löschhistorie bereinigt: " &
            result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
            " Einträge entfernt. Lokal und online werden aktualisiert. " &
            "Sicherung: " & result.LocalBackupPath

                Return result

            Finally
                PasswordVaultFileService.ClearSensitiveData(localVault)
                PasswordVaultFileService.ClearSensitiveData(onlineVault)
            End Try
        End Function

        ''' <summary>
        ''' Copies the backup over the local file, overwriting it. Missing arguments or a missing
        ''' backup file make it return silently. Any copy error is swallowed, so a failed restore
        ''' cannot replace the error message the caller is about to report.
        ''' </summary>
        Private Shared Sub RestoreLocalFromBackupSafe(
    localVaultFilePath As String,
    backupPath As String)
            Try
                ' An empty backupPath is the normal case when no cleanup backup was taken, for
                ' example when the tombstone list was already empty.
                If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse
               String.IsNullOrWhiteSpace(backupPath) OrElse
               Not File.Exists(backupPath) Then

                    Return
                End If

                File.Copy(
            backupPath,
            localVaultFilePath,
            overwrite:=True)

            Catch
                ' Wiederherstellung ist Best-Effort.
            End Try
        End Sub

        ''' <summary>
        ''' Builds a backup path next to the local file, shaped like
        ''' "vault.vaultid-mismatch-backup-&lt;yyyyMMdd-HHmmss&gt;.hpv". It falls back to the
        ''' current directory, the base name "PasswordVault" and the extension ".hpv" when the path
        ''' lacks them.
        ''' </summary>
        Private Shared Function CreateLocalMismatchBackup(
    localVaultFilePath As String) As String
            Dim directoryPath As String =
        Path.GetDirectoryName(localVaultFilePath)

            If String.IsNullOrWhiteSpace(directoryPath) Then
                directoryPath = Environment.CurrentDirectory
            End If

            Dim localFileNameWithoutExtension As String =
        Path.GetFileNameWithoutExtension(localVaultFilePath)

            If String.IsNullOrWhiteSpace(localFileNameWithoutExtension) Then
                localFileNameWithoutExtension = "PasswordVault"
            End If

            Dim localFileExtension As String =
        Path.GetExtension(localVaultFilePath)

            If String.IsNullOrWhiteSpace(localFileExtension) Then
                localFileExtension = ".hpv"
            End If

            ' Local time with second resolution and the invariant culture, so the digits do not
            ' depend on the user's regional settings.
            Dim timestamp As String =
        DateTime.Now.ToString(
            "yyyyMMdd-HHmmss",
            CultureInfo.InvariantCulture)

            Dim backupFileName As String =
        localFileNameWithoutExtension &
        ".vaultid-mismatch-backup-" & timestamp &
        localFileExtension

            Dim backupPath As String =
        Path.Combine(directoryPath, backupFileName)

            Dim duplicateCounter As Integer = 1

            ' Two backups within the same second would collide. The loop appends -1, -2, … until a
            ' free name is found, for example "vault.vaultid-mismatch-backup-<stamp>-1.hpv".
            While File.Exists(backupPath)
                backupFileName =
                    localFileNameWithoutExtension &
                    ".vaultid-mismatch-backup-" & timestamp &
                    "-" & duplicateCounter.ToString(CultureInfo.InvariantCulture) &
                    localFileExtension

                backupPath = Path.Combine(directoryPath, backupFileName)
                duplicateCounter += 1
            End While

            Return backupPath
        End Function

        ''' <summary>
        ''' Merges onlineVault into localVault and fills the counters in result. Only localVault is
        ''' rewritten; onlineVault is only read, apart from the reference remaps done in MergeAreas
        ''' and MergeCategories on the local side. Structure is merged first, then entries and
        ''' tombstones are merged per id through case-insensitive maps built from clones, and the
        ''' lists are rebuilt in local order. It returns True when the local vault changed, and sets
        ''' OnlineUploadRequired when either side differs.
        ''' </summary>
        Private Shared Function MergeVaultPayload(
        localVault As PasswordVaultPayload,
        onlineVault As PasswordVaultPayload,
        result As PasswordVaultOnlineSyncResult) As Boolean
            Dim localChanged As Boolean = False
            Dim onlineChanged As Boolean = False

            localChanged =
            MergeAreas(localVault, onlineVault, result) OrElse
            localChanged

            localChanged =
            MergeCategories(localVault, onlineVault, result) OrElse
            localChanged

            ' Areas or categories that are newer or only present locally make the online copy
            ' outdated, so they trigger an upload.
            If result.OnlineStructureUpdateCount > 0 Then
                onlineChanged = True
            End If

            ' The original local order is captured before any map is modified. The rebuild at the
            ' end then keeps existing entries where the user had them.
            Dim localEntryOrder As List(Of String) =
            GetEntryOrder(localVault.Entries)

            Dim localTombstoneOrder As List(Of String) =
            GetTombstoneOrder(localVault.Tombstones)

            ' These maps are built after MergeAreas and MergeCategories. Entries therefore already
            ' carry any area or category ids remapped there.
            Dim localEntryMap As Dictionary(Of String, VaultItemPayload) =
            BuildEntryMap(localVault.Entries)

            Dim onlineEntryMap As Dictionary(Of String, VaultItemPayload) =
            BuildEntryMap(onlineVault.Entries)

            Dim localTombstoneMap As Dictionary(Of String, VaultItemTombstonePayload) =
            BuildTombstoneMap(localVault.Tombstones)

            Dim onlineTombstoneMap As Dictionary(Of String, VaultItemTombstonePayload) =
            BuildTombstoneMap(onlineVault.Tombstones)

            ' A side with a higher CleanupGeneration has already purged old tombstones. The other
            ' side's tombstones are left out of the merge, so purged deletion markers do not come
            ' back, and that other side takes the merged state.
            If localVault.CleanupGeneration > onlineVault.CleanupGeneration Then
                onlineTombstoneMap.Clear()
                onlineChanged = True
            ElseIf onlineVault.CleanupGeneration > localVault.CleanupGeneration Then
                localTombstoneMap.Clear()
                localChanged = True
            End If

            ' Each side is cleaned on its own first: an id that is both an entry and a tombstone
            ' on one side is reduced to one of the two. The per-id decision below can then assume
            ' at most one state per side. Local collisions set localChanged, online ones
            ' onlineChanged.
            RemoveInternalEntryTombstoneCollisions(
            localEntryMap,
            localTombstoneMap,
            result,
            True,
            localChanged)

            RemoveInternalEntryTombstoneCollisions(
                onlineEntryMap,
                onlineTombstoneMap,
                result,
                False,
                onlineChanged)

            ' The union of every id from all four maps, compared case-insensitively like the maps,
            ' so each id is decided exactly once.
            Dim allIds As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)

            For Each id As String In localEntryMap.Keys
                allIds.Add(id)
            Next

            For Each id As String In onlineEntryMap.Keys
                allIds.Add(id)
            Next

            For Each id As String In localTombstoneMap.Keys
                allIds.Add(id)
            Next

            For Each id As String In onlineTombstoneMap.Keys
                allIds.Add(id)
            Next

            ' Per-id precedence: tombstones on both sides first, then a local tombstone, then an
            ' online tombstone, and only then live entries. A deletion marker therefore beats a
            ' live entry on the other side without comparing timestamps.
            For Each id As String In allIds
                Dim localEntry As VaultItemPayload = Nothing
                Dim onlineEntry As VaultItemPayload = Nothing
                Dim localTombstone As VaultItemTombstonePayload = Nothing
                Dim onlineTombstone As VaultItemTombstonePayload = Nothing

                localEntryMap.TryGetValue(id, localEntry)
                onlineEntryMap.TryGetValue(id, onlineEntry)
                localTombstoneMap.TryGetValue(id, localTombstone)
                onlineTombstoneMap.TryGetValue(id, onlineTombstone)

                ' Both sides deleted the item. The later DeletedAtUtc is kept locally. An equal
                ' timestamp changes nothing, though it is still counted in BothTombstoneCount.
                If localTombstone IsNot Nothing AndAlso
               onlineTombstone IsNot Nothing Then
                    result.BothTombstoneCount += 1

                    ' For example, local deleted at 08:00Z and online at 09:00Z gives the online
                    ' tombstone. If local were 10:00Z instead, the local one would stay and the
                    ' online copy would be marked for update.
                    If NormalizeUtc(onlineTombstone.DeletedAtUtc) >
                   NormalizeUtc(localTombstone.DeletedAtUtc) Then

                        localTombstoneMap(id) =
                        CloneTombstone(onlineTombstone)

                        localChanged = True
                        result.OnlineNewerTombstoneCount += 1

                    ElseIf NormalizeUtc(localTombstone.DeletedAtUtc) >
                       NormalizeUtc(onlineTombstone.DeletedAtUtc) Then

                        onlineChanged = True
                        result.LocalNewerTombstoneCount += 1
                    End If

                    ' Any local entry with this id is removed, even if it was the newer edit,
                    ' because a tombstone is present on both sides.
                    If localEntryMap.Remove(id) Then
                        localChanged = True
                    End If

                ElseIf localTombstone IsNot Nothing Then
                    ' A local deletion wins over a live online entry. onlineChanged makes the
                    ' caller upload the deletion. If online had the same tombstone, the first
                    ' branch would have taken it.
                    If onlineEntry IsNot Nothing Then
                        result.LocalTombstoneBeatsOnlineEntryCount += 1
                        onlineChanged = True
                    ElseIf onlineTombstone Is Nothing Then
                        result.LocalOnlyTombstoneCount += 1
                        onlineChanged = True
                    End If

                    If localEntryMap.Remove(id) Then
                        localChanged = True
                    End If

                ElseIf onlineTombstone IsNot Nothing Then
                    ' The online deletion is applied locally: any local entry is removed and the
                    ' tombstone copied. For example, online tombstone X plus local entry X counts
                    ' one OnlineTombstoneBeatsLocalEntry, and X disappears locally.
                    result.OnlineTombstoneBeatsLocalEntryCount +=
                    If(localEntry IsNot Nothing, 1, 0)

                    If localEntry Is Nothing Then
                        result.OnlineOnlyTombstoneCount += 1
                    End If

                    If localEntry IsNot Nothing Then
                        localEntryMap.Remove(id)
                    End If

                    ' Copied even when no local entry existed, so the deletion is remembered and a
                    ' later merge with a third copy still removes the item.
                    localTombstoneMap(id) =
                    CloneTombstone(onlineTombstone)

                    localChanged = True

                ElseIf localEntry IsNot Nothing AndAlso
                       onlineEntry IsNot Nothing Then
                    ' Both sides have a live entry. The later UpdatedAtUtc wins, after
                    ' NormalizeUtc, so Local and Unspecified kinds compare on one UTC scale.
                    Dim localUpdatedAt As DateTime =
                    NormalizeUtc(localEntry.UpdatedAtUtc)

                    Dim onlineUpdatedAt As DateTime =
                    NormalizeUtc(onlineEntry.UpdatedAtUtc)

                    ' Local newer: the local entry stays as it is, and only the online side needs
                    ' the upload.
                    If localUpdatedAt > onlineUpdatedAt Then
                        result.LocalNewerEntryCount += 1
                        onlineChanged = True
                    ElseIf onlineUpdatedAt > localUpdatedAt Then
                        result.OnlineNewerEntryCount += 1
                        localEntryMap(id) = CloneEntry(onlineEntry)
                        localChanged = True
                    Else
                        ' Equal timestamps keep the local entry and mark nothing as changed, even
                        ' if field values differ.
                        result.SameTimestampEntryCount += 1
                    End If

                ElseIf localEntry IsNot Nothing Then
                    ' An entry only present locally is kept and causes an upload, so the online
                    ' copy gains it.
                    result.LocalOnlyEntryCount += 1
                    onlineChanged = True

                ElseIf onlineEntry IsNot Nothing Then
                    ' An entry only present online is copied into the local map. The rebuild
                    ' places it after the locally ordered entries, sorted by title.
                    result.OnlineOnlyEntryCount += 1
                    localEntryMap(id) = CloneEntry(onlineEntry)
                    localChanged = True
                End If
            Next

            ' Replacing the lists also drops entries and tombstones whose ids were removed from
            ' the maps above.
            localVault.Entries =
            RebuildEntriesPreservingLocalOrder(
                localEntryOrder,
                localEntryMap)

            localVault.Tombstones =
            RebuildTombstonesPreservingLocalOrder(
                localTombstoneOrder,
                localTombstoneMap)

            ' Both cleanup markers take the maximum of the two sides.
            localVault.CleanupGeneration =
            Math.Max(localVault.CleanupGeneration, onlineVault.CleanupGeneration)

            ' LastCleanupUtc takes the later of the two cleanup times. MinValue counts as "never",
            ' since NormalizeUtc keeps it unchanged.
            If NormalizeUtc(onlineVault.LastCleanupUtc) > NormalizeUtc(localVault.LastCleanupUtc) Then
                localVault.LastCleanupUtc = onlineVault.LastCleanupUtc
            End If

            result.FinalLocalEntryCount = localVault.Entries.Count
            result.FinalLocalTombstoneCount = localVault.Tombstones.Count
            ' Equivalent to onlineChanged OrElse localChanged. The caller uploads the whole local
            ' file, so a local-only change such as an adopted online entry also triggers the
            ' upload, and both copies end up with the same file.
            result.OnlineUploadRequired =
            If(onlineChanged, True, localChanged)

            Return localChanged
        End Function

        ''' <summary>
        ''' Resolves ids that appear both as an entry and as a tombstone within one side. The newer
        ''' of UpdatedAtUtc and DeletedAtUtc survives, and a tie goes to the tombstone. For example,
        ''' an entry updated 10:00Z and a tombstone deleted 10:00Z leaves only the tombstone; a
        ''' tombstone at 09:00Z would be dropped instead.
        ''' </summary>
        Private Shared Sub RemoveInternalEntryTombstoneCollisions(
    entries As Dictionary(Of String, VaultItemPayload),
    tombstones As Dictionary(Of String, VaultItemTombstonePayload),
    result As PasswordVaultOnlineSyncResult,
    isLocal As Boolean,
    ByRef changed As Boolean)
            ' The colliding ids are copied into a list first, because removing keys while
            ' enumerating the dictionary's Keys would throw.
            Dim collisionIds As List(Of String) =
        entries.Keys.
        Where(Function(id) tombstones.ContainsKey(id)).
        ToList()

            For Each id As String In collisionIds
                If isLocal Then
                    result.LocalEntryAndTombstoneSameIdCount += 1
                Else
                    result.OnlineEntryAndTombstoneSameIdCount += 1
                End If

                Dim entryUpdatedAt As DateTime =
                NormalizeUtc(entries(id).UpdatedAtUtc)

                Dim tombstoneDeletedAt As DateTime =
                NormalizeUtc(tombstones(id).DeletedAtUtc)

                ' >= gives deletion precedence on equal timestamps, the same tie rule the per-id
                ' merge uses for tombstones.
                If tombstoneDeletedAt >= entryUpdatedAt Then
                    entries.Remove(id)
                Else
                    tombstones.Remove(id)
                End If

                changed = True
            Next
        End Sub

        ''' <summary>
        ''' Merges area definitions from online into a local map keyed by trimmed id. Matching ids
        ''' go to the newer UpdatedAtUtc. An online area whose id is unknown locally but whose name
        ''' matches a local area takes over that local area under the online id, and local
        ''' references are remapped. The return value reports whether the local Areas list was
        ''' rebuilt.
        ''' </summary>
        Private Shared Function MergeAreas(
    localVault As PasswordVaultPayload,
    onlineVault As PasswordVaultPayload,
    result As PasswordVaultOnlineSyncResult) As Boolean
            Dim localChanged As Boolean = False

            Dim localAreaMap As Dictionary(Of String, VaultAreaDefinition) =
            BuildAreaMap(localVault.Areas)

            ' The name map is built from the cloned values of localAreaMap. The area found by name
            ' is therefore a clone that still holds its old local id.
            Dim localAreaNameMap As Dictionary(Of String, VaultAreaDefinition) =
            BuildAreaNameMap(localAreaMap.Values)

            Dim onlineAreaMap As Dictionary(Of String, VaultAreaDefinition) =
            BuildAreaMap(onlineVault.Areas)

            ' Local order of trimmed ids. ReplaceOrderId edits it in place, so a renamed area
            ' keeps its position.
            Dim localAreaOrder As List(Of String) =
            localVault.Areas.
            Where(Function(area) area IsNot Nothing AndAlso
                                 Not String.IsNullOrWhiteSpace(area.Id)).
            Select(Function(area) area.Id.Trim()).
            ToList()

            For Each onlinePair As KeyValuePair(Of String, VaultAreaDefinition) In onlineAreaMap
                Dim onlineArea As VaultAreaDefinition = onlinePair.Value

                If onlineArea Is Nothing Then
                    Continue For
                End If

                Dim onlineId As String =
                If(onlineArea.Id, String.Empty).Trim()

                If String.IsNullOrWhiteSpace(onlineId) Then
                    Continue For
                End If

                Dim localArea As VaultAreaDefinition = Nothing

                ' Same id on both sides: a pure timestamp comparison. An equal UpdatedAtUtc
                ' changes nothing and counts as neither newer.
                If localAreaMap.TryGetValue(
                onlineId,
                localArea) Then

                    ' Online newer: the online definition replaces the local one in the map, which
                    ' forces the rebuild at the end.
                    If NormalizeUtc(onlineArea.UpdatedAtUtc) >
                   NormalizeUtc(localArea.UpdatedAtUtc) Then

                        localAreaMap(onlineId) =
                        CloneArea(onlineArea)

                        result.OnlineNewerAreaCount += 1
                        localChanged = True

                    ElseIf NormalizeUtc(localArea.UpdatedAtUtc) >
                       NormalizeUtc(onlineArea.UpdatedAtUtc) Then

                        result.LocalNewerAreaCount += 1

                        ' Lokale Arbeitsstruktur ist aktueller:
                        ' Online muss später aktualisiert werden.
                        result.OnlineStructureUpdateCount += 1
                    End If

                    ' Continue skips the name matching below: an id match always takes precedence
                    ' over a name match.
                    Continue For
                End If

                ' Gleiche Structure lokal angelegt, online aber bereits gelöscht
                ' oder mit einer anderen Id synchronisiert.
                ' Dann darf keine zweite aktive Structure mit demselben Namen entstehen.
                Dim localAreaNameKey As String =
                NormalizeStructureName(onlineArea.Name)

                ' Example: local has area L1 "Privat", online has O7 " privat ". Both normalise to
                ' "PRIVAT", so L1 is re-keyed to O7. Categories, entries and the preferred filter
                ' that pointed to L1 now point to O7.
                If Not String.IsNullOrWhiteSpace(localAreaNameKey) AndAlso
               localAreaNameMap.TryGetValue(
                   localAreaNameKey,
                   localArea) Then

                    Dim localConflictAreaId As String =
                    If(localArea.Id, String.Empty).Trim()

                    If Not String.IsNullOrWhiteSpace(localConflictAreaId) Then
                        ' References are rewritten on localVault's own lists. MergeCategories and
                        ' the entry maps in MergeVaultPayload read those lists later, so they see
                        ' the new id.
                        RemapAreaReferences(
                        localVault,
                        localConflictAreaId,
                        onlineId)

                        ReplaceOrderId(
                        localAreaOrder,
                        localConflictAreaId,
                        onlineId)

                        localAreaMap.Remove(localConflictAreaId)
                    End If

                    ' The conflict is settled by timestamp. A newer local definition keeps its
                    ' name and fields under the online id and is counted as an online structure
                    ' update. Otherwise the online definition is taken.
                    If NormalizeUtc(localArea.UpdatedAtUtc) >
                   NormalizeUtc(onlineArea.UpdatedAtUtc) Then

                        localAreaMap(onlineId) =
                        CloneAreaWithId(localArea, onlineId)

                        result.LocalNewerAreaCount += 1
                        result.OnlineStructureUpdateCount += 1

                    Else
                        ' An equal timestamp also takes the online copy here, unlike the id-match
                        ' case above, because the local entry under the old id was removed and
                        ' something has to stand under the online id.
                        localAreaMap(onlineId) =
                        CloneArea(onlineArea)

                        If NormalizeUtc(onlineArea.UpdatedAtUtc) >
                       NormalizeUtc(localArea.UpdatedAtUtc) Then

                            result.OnlineNewerAreaCount += 1
                        End If
                    End If

                    localChanged = True

                    Continue For
                End If

                ' Online neu, lokal derzeit nicht vorhanden.
                localAreaMap(onlineId) =
                CloneArea(onlineArea)

                ' The new area is registered by name. A second online area with the same name in
                ' this pass then folds into it instead of adding a duplicate.
                If Not String.IsNullOrWhiteSpace(localAreaNameKey) Then
                    localAreaNameMap(localAreaNameKey) =
                    localAreaMap(onlineId)
                End If

                result.OnlineOnlyAreaCount += 1
                localChanged = True
            Next

            ' After the loop, every key left that is unknown online is local-only, and the online
            ' copy must be updated to include it.
            For Each localPair As KeyValuePair(Of String, VaultAreaDefinition) In localAreaMap
                If Not onlineAreaMap.ContainsKey(localPair.Key) Then
                    result.LocalOnlyAreaCount += 1
                    result.OnlineStructureUpdateCount += 1
                End If
            Next

            ' The Areas list is rebuilt only when the local side actually changed. Differences
            ' where local is newer leave it untouched.
            If localChanged Then
                localVault.Areas =
                RebuildAreasPreservingLocalOrder(
                    localAreaOrder,
                    localAreaMap)
            End If

            Return localChanged
        End Function

        ''' <summary>
        ''' Same algorithm as MergeAreas, applied to categories. The fallback match uses the pair
        ''' (AreaId, name) rather than the name alone, so equal names under different areas stay
        ''' separate categories.
        ''' </summary>
        Private Shared Function MergeCategories(
    localVault As PasswordVaultPayload,
    onlineVault As PasswordVaultPayload,
    result As PasswordVaultOnlineSyncResult) As Boolean
            Dim localChanged As Boolean = False

            Dim localCategoryMap As Dictionary(Of String, VaultCategoryDefinition) =
            BuildCategoryMap(localVault.Categories)

            ' Built after MergeAreas has remapped category AreaIds in localVault. A local category
            ' therefore matches an online one once both point at the merged area id.
            Dim localCategoryKeyMap As Dictionary(Of String, VaultCategoryDefinition) =
            BuildCategoryKeyMap(localCategoryMap.Values)

            Dim onlineCategoryMap As Dictionary(Of String, VaultCategoryDefinition) =
            BuildCategoryMap(onlineVault.Categories)

            Dim localCategoryOrder As List(Of String) =
            localVault.Categories.
            Where(Function(category) category IsNot Nothing AndAlso
                                 Not String.IsNullOrWhiteSpace(category.Id)).
            Select(Function(category) category.Id.Trim()).
            ToList()

            For Each onlinePair As KeyValuePair(Of String, VaultCategoryDefinition) In onlineCategoryMap
                Dim onlineCategory As VaultCategoryDefinition = onlinePair.Value

                If onlineCategory Is Nothing Then
                    Continue For
                End If

                Dim onlineId As String =
                If(onlineCategory.Id, String.Empty).Trim()

                If String.IsNullOrWhiteSpace(onlineId) Then
                    Continue For
                End If

                Dim localCategory As VaultCategoryDefinition = Nothing

                ' Same id: newer UpdatedAtUtc wins, equal changes nothing, exactly as for areas.
                If localCategoryMap.TryGetValue(
                onlineId,
                localCategory) Then

                    If NormalizeUtc(onlineCategory.UpdatedAtUtc) >
                   NormalizeUtc(localCategory.UpdatedAtUtc) Then

                        localCategoryMap(onlineId) =
                        CloneCategory(onlineCategory)

                        result.OnlineNewerCategoryCount += 1
                        localChanged = True

                    ElseIf NormalizeUtc(localCategory.UpdatedAtUtc) >
                       NormalizeUtc(onlineCategory.UpdatedAtUtc) Then

                        result.LocalNewerCategoryCount += 1
                        result.OnlineStructureUpdateCount += 1
                    End If

                    Continue For
                End If

                ' Gleiche Structure lokal angelegt, online aber bereits gelöscht
                ' oder mit einer anderen Id synchronisiert.
                ' Dann darf keine zweite aktive Kategorie mit demselben Namen entstehen.
                Dim localCategoryKey As String =
                BuildCategoryNameKey(
                    onlineCategory.AreaId,
                    onlineCategory.Name)

                ' Example: online category C9 in area O7 named "Mail", local C2 in O7 named
                ' "mail". The key "O7|MAIL" matches, and local entries with CategoryId C2 are
                ' moved to C9.
                If Not String.IsNullOrWhiteSpace(localCategoryKey) AndAlso
               localCategoryKeyMap.TryGetValue(
                   localCategoryKey,
                   localCategory) Then

                    Dim localConflictCategoryId As String =
                    If(localCategory.Id, String.Empty).Trim()

                    If Not String.IsNullOrWhiteSpace(localConflictCategoryId) Then
                        ' Only entries refer to categories, so RemapCategoryReferences rewrites
                        ' entry CategoryIds and nothing else.
                        RemapCategoryReferences(
                        localVault,
                        localConflictCategoryId,
                        onlineId)

                        ReplaceOrderId(
                        localCategoryOrder,
                        localConflictCategoryId,
                        onlineId)

                        localCategoryMap.Remove(localConflictCategoryId)
                    End If

                    If NormalizeUtc(localCategory.UpdatedAtUtc) >
                   NormalizeUtc(onlineCategory.UpdatedAtUtc) Then

                        localCategoryMap(onlineId) =
                        CloneCategoryWithId(localCategory, onlineId)

                        result.LocalNewerCategoryCount += 1
                        result.OnlineStructureUpdateCount += 1

                    Else
                        localCategoryMap(onlineId) =
                        CloneCategory(onlineCategory)

                        If NormalizeUtc(onlineCategory.UpdatedAtUtc) >
                       NormalizeUtc(localCategory.UpdatedAtUtc) Then

                            result.OnlineNewerCategoryCount += 1
                        End If
                    End If

                    localChanged = True

                    Continue For
                End If

                ' No local category with this id or key: the online category is added. Its key is
                ' recorded below, so later online duplicates fold into it.
                localCategoryMap(onlineId) =
                CloneCategory(onlineCategory)

                If Not String.IsNullOrWhiteSpace(localCategoryKey) Then
                    localCategoryKeyMap(localCategoryKey) =
                    localCategoryMap(onlineId)
                End If

                result.OnlineOnlyCategoryCount += 1
                localChanged = True
            Next

            ' Categories still present locally but unknown online mean the online copy needs
            ' updating.
            For Each localPair As KeyValuePair(Of String, VaultCategoryDefinition) In localCategoryMap
                If Not onlineCategoryMap.ContainsKey(localPair.Key) Then
                    result.LocalOnlyCategoryCount += 1
                    result.OnlineStructureUpdateCount += 1
                End If
            Next

            ' When nothing changed locally, the original Categories list is left as it is.
            If localChanged Then
                localVault.Categories =
                RebuildCategoriesPreservingLocalOrder(
                    localCategoryOrder,
                    localCategoryMap)
            End If

            Return localChanged
        End Function

        ''' <summary>
        ''' Makes a freshly decrypted payload safe to merge. Null lists and Settings become empty
        ''' instances, a negative CleanupGeneration is raised to 0, and a set LastCleanupUtc is
        ''' converted to UTC. MinValue stays as the "never cleaned" marker.
        ''' </summary>
        Private Shared Sub NormalizeVaultCollections(
        vault As PasswordVaultPayload)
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

            If vault.CleanupGeneration < 0 Then
                vault.CleanupGeneration = 0
            End If

            ' MinValue is skipped explicitly. NormalizeUtc would keep it anyway, but this states
            ' that "never" is kept as it is.
            If vault.LastCleanupUtc <> DateTime.MinValue Then
                vault.LastCleanupUtc =
                NormalizeUtc(vault.LastCleanupUtc)
            End If
        End Sub

        ''' <summary>
        ''' Builds the user-facing summary from the counters filled during the merge. Entry changes
        ''' count every decision except equal timestamps, tombstone changes count every tombstone
        ''' decision, and structure changes count area and category differences. Collision counts
        ''' and SameTimestampEntryCount are not part of the totals.
        ''' </summary>
        Private Shared Function BuildSyncMessage(
        result As PasswordVaultOnlineSyncResult) As String
            Dim entryChangeCount As Integer =
            result.LocalOnlyEntryCount +
            result.OnlineOnlyEntryCount +
            result.LocalNewerEntryCount +
            result.OnlineNewerEntryCount +
            result.LocalTombstoneBeatsOnlineEntryCount +
            result.OnlineTombstoneBeatsLocalEntryCount

            Dim tombstoneChangeCount As Integer =
            result.LocalOnlyTombstoneCount +
            result.OnlineOnlyTombstoneCount +
            result.OnlineNewerTombstoneCount +
            result.LocalNewerTombstoneCount

            Dim structureChangeCount As Integer =
            result.OnlineOnlyAreaCount +
            result.OnlineOnlyCategoryCount +
            result.OnlineNewerAreaCount +
            result.OnlineNewerCategoryCount +
            result.LocalOnlyAreaCount +
            result.LocalOnlyCategoryCount +
            result.LocalNewerAreaCount +
            result.LocalNewerCategoryCount

            Dim totalChangeCount As Integer =
            entryChangeCount +
            tombstoneChangeCount +
            structureChangeCount

            ' The "already in sync" text requires zero counted changes and neither flag set. A
            ' collision cleanup alone sets a change flag and so still produces the detailed
            ' message.
            If totalChangeCount = 0 AndAlso
           Not result.LocalChanged AndAlso
           Not result.OnlineUploadRequired Then

                Return "Online-Sync: Lokal und Online sind bereits auf demselben Stand."
            End If

            Dim message As String =
            "Online-Sync abgeschlossen. Einträge: " &
            entryChangeCount.ToString(CultureInfo.InvariantCulture) &
            ", Löschvermerke: " &
            tombstoneChangeCount.ToString(CultureInfo.InvariantCulture) &
            ", Struktur: " &
            structureChangeCount.ToString(CultureInfo.InvariantCulture) &
            ". Lokal geändert: " &
            If(result.LocalChanged, "ja", "nein") &
            ". Online aktualisiert: " &
            If(result.OnlineUploadRequired, "ja", "nein") &
            "."

            ' An extra sentence appears when a deletion marker removed a live entry on the other
            ' side.
            If result.LocalTombstoneBeatsOnlineEntryCount > 0 OrElse
           result.OnlineTombstoneBeatsLocalEntryCount > 0 Then

                message &=
                " Löschvermerke wurden angewendet."
            End If

            ' An extra hint appears when one side held the same id as both entry and tombstone and
            ' RemoveInternalEntryTombstoneCollisions dropped one of them.
            If result.LocalEntryAndTombstoneSameIdCount > 0 OrElse
           result.OnlineEntryAndTombstoneSameIdCount > 0 Then

                message &=
                " Hinweis: Eintrag/Löschvermerk-Kollisionen wurden bereinigt."
            End If

            Return message
        End Function

        ''' <summary>
        ''' Maps entries by trimmed id, case-insensitively, holding clones so merge edits never
        ''' touch the source payload. Null items and blank ids are skipped. With duplicate ids, the
        ''' later item in the list overwrites the earlier one.
        ''' </summary>
        Private Shared Function BuildEntryMap(
        entries As IEnumerable(Of VaultItemPayload)
    ) As Dictionary(Of String, VaultItemPayload)
            Dim result As New Dictionary(Of String, VaultItemPayload)(
            StringComparer.OrdinalIgnoreCase)

            If entries Is Nothing Then
                Return result
            End If

            For Each entry As VaultItemPayload In entries
                If entry Is Nothing OrElse
               String.IsNullOrWhiteSpace(entry.Id) Then
                    Continue For
                End If

                ' The indexer assignment means "last one wins" on duplicate ids, where Add would
                ' throw.
                result(entry.Id.Trim()) = CloneEntry(entry)
            Next

            Return result
        End Function

        Private Shared Function BuildTombstoneMap(
        tombstones As IEnumerable(Of VaultItemTombstonePayload)
    ) As Dictionary(Of String, VaultItemTombstonePayload)
            Dim result As New Dictionary(Of String, VaultItemTombstonePayload)(
            StringComparer.OrdinalIgnoreCase)

            If tombstones Is Nothing Then
                Return result
            End If

            For Each tombstone As VaultItemTombstonePayload In tombstones
                If tombstone Is Nothing OrElse
               String.IsNullOrWhiteSpace(tombstone.Id) Then
                    Continue For
                End If

                result(tombstone.Id.Trim()) = CloneTombstone(tombstone)
            Next

            Return result
        End Function

        Private Shared Function BuildAreaMap(
        areas As IEnumerable(Of VaultAreaDefinition)
    ) As Dictionary(Of String, VaultAreaDefinition)
            Dim result As New Dictionary(Of String, VaultAreaDefinition)(
        StringComparer.OrdinalIgnoreCase)

            If areas Is Nothing Then
                Return result
            End If

            For Each area As VaultAreaDefinition In areas
                If area Is Nothing OrElse
               String.IsNullOrWhiteSpace(area.Id) Then
                    Continue For
                End If

                result(area.Id.Trim()) = CloneArea(area)
            Next

            Return result
        End Function

        Private Shared Function BuildCategoryMap(
        categories As IEnumerable(Of VaultCategoryDefinition)
    ) As Dictionary(Of String, VaultCategoryDefinition)
            Dim result As New Dictionary(Of String, VaultCategoryDefinition)(
            StringComparer.OrdinalIgnoreCase)

            If categories Is Nothing Then
                Return result
            End If

            For Each category As VaultCategoryDefinition In categories
                If category Is Nothing OrElse
               String.IsNullOrWhiteSpace(category.Id) Then
                    Continue For
                End If

                result(category.Id.Trim()) = CloneCategory(category)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Maps normalised area names to areas for the name-based conflict match. Blank names are
        ''' skipped, and on duplicate names the first area in the list is kept.
        ''' </summary>
        Private Shared Function BuildAreaNameMap(
        areas As IEnumerable(Of VaultAreaDefinition)
    ) As Dictionary(Of String, VaultAreaDefinition)
            Dim result As New Dictionary(Of String, VaultAreaDefinition)(
            StringComparer.OrdinalIgnoreCase)

            If areas Is Nothing Then
                Return result
            End If

            For Each area As VaultAreaDefinition In areas
                If area Is Nothing Then
                    Continue For
                End If

                Dim key As String =
                NormalizeStructureName(area.Name)

                ' The ContainsKey check keeps the first area with a given name. This differs from
                ' the id maps, where the last one wins.
                If String.IsNullOrWhiteSpace(key) OrElse
               result.ContainsKey(key) Then
                    Continue For
                End If

                result(key) = area
            Next

            Return result
        End Function

        ''' <summary>
        ''' Same as BuildAreaNameMap, keyed by BuildCategoryNameKey. Categories with a blank area id
        ''' or name produce an empty key and are left out of name matching.
        ''' </summary>
        Private Shared Function BuildCategoryKeyMap(
        categories As IEnumerable(Of VaultCategoryDefinition)
    ) As Dictionary(Of String, VaultCategoryDefinition)
            Dim result As New Dictionary(Of String, VaultCategoryDefinition)(
            StringComparer.OrdinalIgnoreCase)

            If categories Is Nothing Then
                Return result
            End If

            For Each category As VaultCategoryDefinition In categories
                If category Is Nothing Then
                    Continue For
                End If

                Dim key As String =
                BuildCategoryNameKey(
                    category.AreaId,
                    category.Name)

                If String.IsNullOrWhiteSpace(key) OrElse
               result.ContainsKey(key) Then
                    Continue For
                End If

                result(key) = category
            Next

            Return result
        End Function

        ''' <summary>
        ''' Trim plus invariant upper-casing, so "  Bank " and "bank" both give "BANK".
        ''' </summary>
        Private Shared Function NormalizeStructureName(
        value As String
    ) As String
            Return If(value, String.Empty).Trim().ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Builds the category match key "AREAID|NAME" from the trimmed, upper-cased area id and
        ''' name, for example ("o7", " Mail ") gives "O7|MAIL". If either part is blank it returns
        ''' "", which callers treat as "do not match by name".
        ''' </summary>
        Private Shared Function BuildCategoryNameKey(
        areaId As String,
        name As String
    ) As String
            Dim normalizedAreaId As String =
            If(areaId, String.Empty).Trim().ToUpperInvariant()

            Dim normalizedName As String =
            NormalizeStructureName(name)

            If String.IsNullOrWhiteSpace(normalizedAreaId) OrElse
           String.IsNullOrWhiteSpace(normalizedName) Then
                Return String.Empty
            End If

            ' The separator keeps the area id and the name apart in the key.
            Return normalizedAreaId & "|" & normalizedName
        End Function

        ''' <summary>
        ''' Rewrites every reference to oldAreaId in the vault: category AreaIds, entry AreaIds and
        ''' the settings' preferred area filter. Comparison is trimmed and case-insensitive, and the
        ''' new id is written trimmed. Equal or blank ids make it return without changes.
        ''' </summary>
        Private Shared Sub RemapAreaReferences(
        vault As PasswordVaultPayload,
        oldAreaId As String,
        newAreaId As String)
            If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldAreaId) OrElse
           String.IsNullOrWhiteSpace(newAreaId) OrElse
           String.Equals(
            oldAreaId.Trim(),
            newAreaId.Trim(),
            StringComparison.OrdinalIgnoreCase) Then

                Return
            End If

            If vault.Categories IsNot Nothing Then
                For Each category As VaultCategoryDefinition In vault.Categories
                    If category Is Nothing Then
                        Continue For
                    End If

                    If String.Equals(
                    If(category.AreaId, String.Empty).Trim(),
                    oldAreaId.Trim(),
                    StringComparison.OrdinalIgnoreCase) Then

                        category.AreaId =
                        newAreaId.Trim()
                    End If
                Next
            End If

            If vault.Entries IsNot Nothing Then
                For Each entry As VaultItemPayload In vault.Entries
                    If entry Is Nothing Then
                        Continue For
                    End If

                    If String.Equals(
                    If(entry.AreaId, String.Empty).Trim(),
                    oldAreaId.Trim(),
                    StringComparison.OrdinalIgnoreCase) Then

                        entry.AreaId =
                        newAreaId.Trim()
                    End If
                Next
            End If

            ' The preferred filter is remapped too. Otherwise a UI filter would keep pointing at
            ' an area id that no longer exists after the merge.
            If vault.Settings IsNot Nothing Then
                If String.Equals(
                If(vault.Settings.PreferredAreaFilterId, String.Empty).Trim(),
                oldAreaId.Trim(),
                StringComparison.OrdinalIgnoreCase) Then

                    vault.Settings.PreferredAreaFilterId =
                    newAreaId.Trim()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Points every entry whose CategoryId equals oldCategoryId (trimmed, case-insensitive) at
        ''' newCategoryId. It returns without changes when the ids are equal or blank or there are
        ''' no entries.
        ''' </summary>
        Private Shared Sub RemapCategoryReferences(
        vault As PasswordVaultPayload,
        oldCategoryId As String,
        newCategoryId As String)
            If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldCategoryId) OrElse
           String.IsNullOrWhiteSpace(newCategoryId) OrElse
           String.Equals(
            oldCategoryId.Trim(),
            newCategoryId.Trim(),
            StringComparison.OrdinalIgnoreCase) OrElse
           vault.Entries Is Nothing Then

                Return
            End If

            For Each entry As VaultItemPayload In vault.Entries
                If entry Is Nothing Then
                    Continue For
                End If

                If String.Equals(
                If(entry.CategoryId, String.Empty).Trim(),
                oldCategoryId.Trim(),
                StringComparison.OrdinalIgnoreCase) Then

                    entry.CategoryId =
                    newCategoryId.Trim()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Replaces the first matching id in an order list in place, so a remapped area or category
        ''' keeps its original position in the rebuild. Later duplicates are left as they are.
        ''' </summary>
        Private Shared Sub ReplaceOrderId(
        order As IList(Of String),
        oldId As String,
        newId As String)
            If order Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldId) OrElse
           String.IsNullOrWhiteSpace(newId) Then

                Return
            End If

            For index As Integer = 0 To order.Count - 1
                If String.Equals(
                If(order(index), String.Empty).Trim(),
                oldId.Trim(),
                StringComparison.OrdinalIgnoreCase) Then

                    ' Returns after the first hit. The rebuild skips repeated ids anyway, so one
                    ' replacement is enough.
                    order(index) =
                    newId.Trim()

                    Return
                End If
            Next
        End Sub

        Private Shared Sub RemapOnlineAreaReferences(
    vault As PasswordVaultPayload,
    oldAreaId As String,
    newAreaId As String)
            If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldAreaId) OrElse
           String.IsNullOrWhiteSpace(newAreaId) OrElse
           String.Equals(
            oldAreaId.Trim(),
            newAreaId.Trim(),
            StringComparison.OrdinalIgnoreCase) Then

                Return
            End If

            If vault.Categories IsNot Nothing Then
                For Each category As VaultCategoryDefinition In vault.Categories
                    If category Is Nothing Then
                        Continue For
                    End If

                    If String.Equals(
                    If(category.AreaId, String.Empty).Trim(),
                    oldAreaId.Trim(),
                    StringComparison.OrdinalIgnoreCase) Then

                        category.AreaId =
                        newAreaId.Trim()
                    End If
                Next
            End If

            If vault.Entries IsNot Nothing Then
                For Each entry As VaultItemPayload In vault.Entries
                    If entry Is Nothing Then
                        Continue For
                    End If

                    If String.Equals(
                    If(entry.AreaId, String.Empty).Trim(),
                    oldAreaId.Trim(),
                    StringComparison.OrdinalIgnoreCase) Then

                        entry.AreaId =
                        newAreaId.Trim()
                    End If
                Next
            End If
        End Sub

        Private Shared Sub RemapOnlineCategoryReferences(
    vault As PasswordVaultPayload,
    oldCategoryId As String,
    newCategoryId As String)
            If vault Is Nothing OrElse
           String.IsNullOrWhiteSpace(oldCategoryId) OrElse
           String.IsNullOrWhiteSpace(newCategoryId) OrElse
           String.Equals(
            oldCategoryId.Trim(),
            newCategoryId.Trim(),
            StringComparison.OrdinalIgnoreCase) OrElse
           vault.Entries Is Nothing Then

                Return
            End If

            For Each entry As VaultItemPayload In vault.Entries
                If entry Is Nothing Then
                    Continue For
                End If

                If String.Equals(
                If(entry.CategoryId, String.Empty).Trim(),
                oldCategoryId.Trim(),
                StringComparison.OrdinalIgnoreCase) Then

                    entry.CategoryId =
                    newCategoryId.Trim()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Captures the trimmed ids of the local entries in list order, skipping nulls and blank
        ''' ids. It is the reference order for RebuildEntriesPreservingLocalOrder.
        ''' </summary>
        Private Shared Function GetEntryOrder(
        entries As IEnumerable(Of VaultItemPayload)
    ) As List(Of String)
            If entries Is Nothing Then
                Return New List(Of String)()
            End If

            Return entries.
            Where(Function(entry) entry IsNot Nothing AndAlso
                                  Not String.IsNullOrWhiteSpace(entry.Id)).
            Select(Function(entry) entry.Id.Trim()).
            ToList()
        End Function

        Private Shared Function GetTombstoneOrder(
        tombstones As IEnumerable(Of VaultItemTombstonePayload)
    ) As List(Of String)
            If tombstones Is Nothing Then
                Return New List(Of String)()
            End If

            Return tombstones.
            Where(Function(tombstone) tombstone IsNot Nothing AndAlso
                                      Not String.IsNullOrWhiteSpace(tombstone.Id)).
            Select(Function(tombstone) tombstone.Id.Trim()).
            ToList()
        End Function

        ''' <summary>
        ''' Rebuilds the entry list from the merged map. Ids from the old local order come first in
        ''' that order, and ids only in the map (typically adopted from online) follow, sorted by
        ''' title without regard to case. For example, order [A, B] with map {B, C, A} gives [A, B,
        ''' C]. Ids present in the order but removed from the map are dropped.
        ''' </summary>
        Private Shared Function RebuildEntriesPreservingLocalOrder(
        order As IEnumerable(Of String),
        map As Dictionary(Of String, VaultItemPayload)
    ) As List(Of VaultItemPayload)
            Dim result As New List(Of VaultItemPayload)()
            Dim addedIds As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)

            If order IsNot Nothing Then
                For Each id As String In order
                    If String.IsNullOrWhiteSpace(id) OrElse
                   addedIds.Contains(id) Then
                        Continue For
                    End If

                    Dim entry As VaultItemPayload = Nothing

                    If map.TryGetValue(
                    id,
                    entry) Then

                        result.Add(CloneEntry(entry))
                        addedIds.Add(id)
                    End If
                Next
            End If

            ' Items already placed through the order list are skipped via addedIds, so each id
            ' appears once.
            For Each entry As VaultItemPayload In
            map.Values.OrderBy(
                Function(item)
                    Return If(item.Title, String.Empty)
                End Function,
                StringComparer.OrdinalIgnoreCase)

                If entry Is Nothing OrElse
               String.IsNullOrWhiteSpace(entry.Id) OrElse
               addedIds.Contains(entry.Id) Then
                    Continue For
                End If

                result.Add(CloneEntry(entry))
                addedIds.Add(entry.Id)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Same rebuild for tombstones: the local order first, then new tombstones sorted by
        ''' DeletedAtUtc, oldest first.
        ''' </summary>
        Private Shared Function RebuildTombstonesPreservingLocalOrder(
        order As IEnumerable(Of String),
        map As Dictionary(Of String, VaultItemTombstonePayload)
    ) As List(Of VaultItemTombstonePayload)
            Dim result As New List(Of VaultItemTombstonePayload)()
            Dim addedIds As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)

            If order IsNot Nothing Then
                For Each id As String In order
                    If String.IsNullOrWhiteSpace(id) OrElse
                   addedIds.Contains(id) Then
                        Continue For
                    End If

                    Dim tombstone As VaultItemTombstonePayload = Nothing

                    If map.TryGetValue(
                    id,
                    tombstone) Then

                        result.Add(CloneTombstone(tombstone))
                        addedIds.Add(id)
                    End If
                Next
            End If

            ' Sorting by normalised deletion time keeps newly added tombstones in chronological
            ' order after the existing ones.
            For Each tombstone As VaultItemTombstonePayload In
            map.Values.OrderBy(
                Function(item)
                    Return NormalizeUtc(item.DeletedAtUtc)
                End Function)

                If tombstone Is Nothing OrElse
               String.IsNullOrWhiteSpace(tombstone.Id) OrElse
               addedIds.Contains(tombstone.Id) Then
                    Continue For
                End If

                result.Add(CloneTombstone(tombstone))
                addedIds.Add(tombstone.Id)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Area rebuild: the local order first, then new areas by SortOrder and then by name,
        ''' case-insensitively. A re-keyed area keeps its slot, because ReplaceOrderId already
        ''' changed its id in the order list.
        ''' </summary>
        Private Shared Function RebuildAreasPreservingLocalOrder(
        order As IEnumerable(Of String),
        map As Dictionary(Of String, VaultAreaDefinition)
    ) As List(Of VaultAreaDefinition)
            Dim result As New List(Of VaultAreaDefinition)()
            Dim addedIds As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)

            If order IsNot Nothing Then
                For Each id As String In order
                    If String.IsNullOrWhiteSpace(id) OrElse
                   addedIds.Contains(id) Then
                        Continue For
                    End If

                    Dim area As VaultAreaDefinition = Nothing

                    If map.TryGetValue(
                    id,
                    area) Then

                        result.Add(CloneArea(area))
                        addedIds.Add(id)
                    End If
                Next
            End If

            ' ThenBy only matters when two new areas share the same SortOrder.
            For Each area As VaultAreaDefinition In
            map.Values.OrderBy(
                Function(item)
                    Return item.SortOrder
                End Function).
            ThenBy(
                Function(item)
                    Return If(item.Name, String.Empty)
                End Function,
                StringComparer.OrdinalIgnoreCase)

                If area Is Nothing OrElse
               String.IsNullOrWhiteSpace(area.Id) OrElse
               addedIds.Contains(area.Id) Then
                    Continue For
                End If

                result.Add(CloneArea(area))
                addedIds.Add(area.Id)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Category rebuild with the same rule as areas: the local order first, then remaining
        ''' categories by SortOrder and then by name.
        ''' </summary>
        Private Shared Function RebuildCategoriesPreservingLocalOrder(
        order As IEnumerable(Of String),
        map As Dictionary(Of String, VaultCategoryDefinition)
    ) As List(Of VaultCategoryDefinition)
            Dim result As New List(Of VaultCategoryDefinition)()
            Dim addedIds As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)

            If order IsNot Nothing Then
                For Each id As String In order
                    If String.IsNullOrWhiteSpace(id) OrElse
                   addedIds.Contains(id) Then
                        Continue For
                    End If

                    Dim category As VaultCategoryDefinition = Nothing

                    If map.TryGetValue(
                    id,
                    category) Then

                        result.Add(CloneCategory(category))
                        addedIds.Add(id)
                    End If
                Next
            End If

            For Each category As VaultCategoryDefinition In
            map.Values.OrderBy(
                Function(item)
                    Return item.SortOrder
                End Function).
            ThenBy(
                Function(item)
                    Return If(item.Name, String.Empty)
                End Function,
                StringComparer.OrdinalIgnoreCase)

                If category Is Nothing OrElse
               String.IsNullOrWhiteSpace(category.Id) OrElse
               addedIds.Contains(category.Id) Then
                    Continue For
                End If

                result.Add(CloneCategory(category))
                addedIds.Add(category.Id)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Deep copy of an entry. Null strings become "", a null ItemType becomes
        ''' "PasswordManager", timestamps are normalised to UTC, and all four secret byte arrays are
        ''' copied by CloneBytes. The merged lists therefore hold their own buffers, independent of
        ''' the source payloads.
        ''' </summary>
        Private Shared Function CloneEntry(source As VaultItemPayload) As VaultItemPayload
            If source Is Nothing Then
                Return Nothing
            End If

            ' The id is trimmed here as well. Map keys and stored ids therefore agree, even if the
            ' source id had surrounding spaces.
            Return New VaultItemPayload() With {
                .Id = If(source.Id, String.Empty).Trim(),
                .ItemType = If(source.ItemType, "PasswordManager"),
                .AreaId = If(source.AreaId, String.Empty),
                .AreaNameSnapshot = If(source.AreaNameSnapshot, String.Empty),
                .CategoryId = If(source.CategoryId, String.Empty),
                .CategoryNameSnapshot = If(source.CategoryNameSnapshot, String.Empty),
                .Title = If(source.Title, String.Empty),
                .UserName = If(source.UserName, String.Empty),
                .Email = If(source.Email, String.Empty),
                .Url = If(source.Url, String.Empty),
                .SecretUtf8 = CloneBytes(source.SecretUtf8),
                .PinUtf8 = CloneBytes(source.PinUtf8),
                .TotpSecretUtf8 = CloneBytes(source.TotpSecretUtf8),
                .RecoveryCodesUtf8 = CloneBytes(source.RecoveryCodesUtf8),
                .Notes = If(source.Notes, String.Empty),
                .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
                .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
            }
        End Function

        ''' <summary>
        ''' Copies a tombstone with its trimmed id, the same ItemType default as entries, and both
        ''' timestamps normalised to UTC.
        ''' </summary>
        Private Shared Function CloneTombstone(
        source As VaultItemTombstonePayload
    ) As VaultItemTombstonePayload
            If source Is Nothing Then
                Return Nothing
            End If

            Return New VaultItemTombstonePayload() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .ItemType = If(source.ItemType, "PasswordManager"),
            .DeletedAtUtc = NormalizeUtc(source.DeletedAtUtc),
            .SourceUpdatedAtUtc = NormalizeUtc(source.SourceUpdatedAtUtc)
        }
        End Function

        ''' <summary>
        ''' Copies an area definition. IsActive and SortOrder are copied as they are, the name falls
        ''' back to "" and the timestamps are normalised.
        ''' </summary>
        Private Shared Function CloneArea(
        source As VaultAreaDefinition
    ) As VaultAreaDefinition
            If source Is Nothing Then
                Return Nothing
            End If

            Return New VaultAreaDefinition() With {
            .Id = If(source.Id, String.Empty).Trim(),
            .Name = If(source.Name, String.Empty),
            .IsActive = source.IsActive,
            .SortOrder = source.SortOrder,
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
        End Function

        ''' <summary>
        ''' Clones an area and replaces its id. MergeAreas uses it to keep a newer local definition
        ''' under the id the online side already uses.
        ''' </summary>
        Private Shared Function CloneAreaWithId(
    source As VaultAreaDefinition,
    areaId As String) As VaultAreaDefinition
            Dim result As VaultAreaDefinition = CloneArea(source)

            If result IsNot Nothing Then
                result.Id = If(areaId, String.Empty).Trim()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Category version of CloneAreaWithId. Everything except the id comes from the local
        ''' definition.
        ''' </summary>
        Private Shared Function CloneCategoryWithId(
    source As VaultCategoryDefinition,
    categoryId As String) As VaultCategoryDefinition
            Dim result As VaultCategoryDefinition = CloneCategory(source)

            If result IsNot Nothing Then
                result.Id = If(categoryId, String.Empty).Trim()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Copies a category. AreaId is copied untrimmed but null-safe. Comparisons elsewhere trim
        ''' it anyway.
        ''' </summary>
        Private Shared Function CloneCategory(
    source As VaultCategoryDefinition) As VaultCategoryDefinition
            If source Is Nothing Then
                Return Nothing
            End If

            Return New VaultCategoryDefinition() With {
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
        ''' Returns a fresh copy of the array. Null or empty input yields Array.Empty, a shared
        ''' zero-length array, so callers never receive Nothing.
        ''' </summary>
        Private Shared Function CloneBytes(value As Byte()) As Byte()
            If value Is Nothing OrElse value.Length = 0 Then
                Return Array.Empty(Of Byte)()
            End If

            Dim result(value.Length - 1) As Byte
            Buffer.BlockCopy(value, 0, result, 0, value.Length)

            Return result
        End Function

        ''' <summary>
        ''' Brings timestamps to UTC for comparison. MinValue stays MinValue, so "never set" always
        ''' sorts first. Local values are converted, so 10:00 local at UTC+2 becomes 08:00 UTC.
        ''' Unspecified values are relabelled as UTC without shifting the clock time.
        ''' </summary>
        Private Shared Function NormalizeUtc(value As DateTime) As DateTime
            If value = DateTime.MinValue Then
                Return DateTime.MinValue
            End If

            If value.Kind = DateTimeKind.Utc Then
                Return value
            End If

            If value.Kind = DateTimeKind.Local Then
                Return value.ToUniversalTime()
            End If

            ' Unspecified is assumed to already hold UTC. SpecifyKind only changes the Kind flag,
            ' not the ticks.
            Return DateTime.SpecifyKind(
        value,
        DateTimeKind.Utc)
        End Function

#Region "FTP / FTPS"

        ''' <summary>
        ''' FTP variant of the existence check. It asks the server for the file size, and if the
        ''' file is missing it creates each folder level, uploads the local file and checks again,
        ''' reporting a failure if the file still cannot be seen.
        ''' </summary>
        Private Shared Function EnsureFtpVaultExists(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String) As PasswordVaultOnlineEnsureResult
            Dim normalizedFolder As String =
        NormalizeFtpRemoteFolder(storage.OnlineRemotePath)

            Dim remoteFilePath As String =
        CombineFtpRemotePath(normalizedFolder, onlineFileName)

            Dim remoteFileUri As Uri =
        BuildFtpUri(storage, remoteFilePath)

            Dim result As New PasswordVaultOnlineEnsureResult() With {
        .RemoteDisplayPath = remoteFilePath
    }

            ' An existing remote file is never overwritten on this path, even if it differs from
            ' the local one.
            If FtpFileExists(storage, remoteFileUri) Then
                result.Success = True
                result.ExistsAlready = True
                result.Created = False
                result.Message = "Online-Datei ist bereits vorhanden."

                Return result
            End If

            ' Directory creation has to come before STOR, because most FTP servers refuse to store
            ' into a missing folder.
            EnsureFtpDirectoryExists(storage, normalizedFolder)
            UploadFtpFile(storage, remoteFileUri, localVaultFilePath)

            ' The second SIZE call confirms that the server really kept the upload, instead of
            ' trusting the STOR response alone.
            If Not FtpFileExists(storage, remoteFileUri) Then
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
        ''' FTP sync. A missing remote file gets a plain upload of the local file with no merge.
        ''' Otherwise the file is downloaded into memory, merged into the local file, and the local
        ''' file is uploaded again when the merge requires it. The downloaded buffer is zeroed in
        ''' Finally.
        ''' </summary>
        Private Shared Function SyncFtpVault(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim normalizedFolder As String =
        NormalizeFtpRemoteFolder(storage.OnlineRemotePath)

            Dim remoteFilePath As String =
        CombineFtpRemotePath(normalizedFolder, onlineFileName)

            Dim remoteFileUri As Uri =
        BuildFtpUri(storage, remoteFilePath)

            ' First-time path. Success depends on whether SIZE finds the uploaded file, and
            ' Created is reported even when that check fails.
            If Not FtpFileExists(storage, remoteFileUri) Then
                EnsureFtpDirectoryExists(storage, normalizedFolder)
                UploadFtpFile(storage, remoteFileUri, localVaultFilePath)

                ' No decryption happens here, so the password is not checked against the local
                ' file on this path.
                Dim initialResult As New PasswordVaultOnlineSyncResult() With {
                .Success = FtpFileExists(storage, remoteFileUri),
                .ExistsAlready = False,
                .Created = True,
                .RemoteDisplayPath = remoteFilePath,
                .Message = "Online-Datei wurde initial erstellt."
            }

                If Not initialResult.Success Then
                    initialResult.Message =
                    "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
                End If

                Return initialResult
            End If

            Dim onlineBytes As Byte() = Nothing

            Try
                ' The download is limited to MaxOnlineVaultBytes. A larger file throws and ends up
                ' as a failed result in SyncOnlineVault.
                onlineBytes =
                DownloadFtpFileToBytes(
                    storage,
                    remoteFileUri)

                Dim result As PasswordVaultOnlineSyncResult =
                MergeOnlineBytesIntoLocalFile(
                    localVaultFilePath,
                    onlineBytes,
                    masterPasswordBytes,
                    remoteFilePath)

                ' The saved local file, possibly rewritten by the merge, is uploaded as a whole,
                ' overwriting the remote copy. A VaultId mismatch or load failure has Success
                ' False and skips this.
                If result.Success AndAlso
               result.OnlineUploadRequired Then
                    UploadFtpFile(
                        storage,
                        remoteFileUri,
                        localVaultFilePath)

                    result.OnlineUploaded = True
                End If

                Return result

            Finally
                ' Zeroes the encrypted download whether the merge succeeded, failed or threw.
                SecureZeroSafe(onlineBytes)
            End Try
        End Function

        ''' <summary>
        ''' FTP tombstone cleanup. It needs an existing remote file, downloads it and runs the merge
        ''' plus local cleanup, then uploads the local file. If that upload fails, the local file is
        ''' restored from the cleanup backup, so local and online are not left with different
        ''' tombstone states.
        ''' </summary>
        Private Shared Function CleanupFtpTombstones(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultMaintenanceResult
            Dim remoteFilePath As String =
        CombineFtpRemotePath(
            NormalizeFtpRemoteFolder(storage.OnlineRemotePath),
            onlineFileName)

            Dim remoteFileUri As Uri =
        BuildFtpUri(storage, remoteFilePath)

            Dim onlineBytes As Byte() = Nothing
            Dim result As PasswordVaultMaintenanceResult = Nothing

            Try
                ' Unlike sync, cleanup never creates the remote file. Without an online copy there
                ' is nothing to reconcile against.
                If Not FtpFileExists(storage, remoteFileUri) Then
                    Return New PasswordVaultMaintenanceResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remoteFilePath,
                    .Message = "Online-Vault wurde nicht gefunden. Löschhistorie wurde nicht bereinigt."
                }
                End If

                onlineBytes =
                DownloadFtpFileToBytes(
                storage,
                remoteFileUri)

                result =
                CleanupOnlineBytesAndLocalFile(
                    localVaultFilePath,
                    onlineBytes,
                    masterPasswordBytes,
                    remoteFilePath)

                ' No upload is needed when cleanup failed or when there was neither a merge
                ' difference nor removed tombstones.
                If result Is Nothing OrElse
               Not result.Success OrElse
               (Not result.OnlineUploadRequired AndAlso
                result.CleanedTombstoneCount <= 0) Then

                    Return result
                End If

                ' The upload has its own Try, so a transfer error can trigger the local restore
                ' before the outer Finally zeroes the buffer.
                Try
                    UploadFtpFile(
                    storage,
                    remoteFileUri,
                    localVaultFilePath)

                    result.OnlineUploaded = True

                    If result.CleanedTombstoneCount > 0 Then
                        result.Message =
                        "Löschhistorie lokal und online bereinigt: " &
                        result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                        " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                    Else
                        result.Message =
                        "Online-Stand nach vorherigem Abgleich aktualisiert. Löschhistorie war bereits leer."
                    End If

                Catch uploadEx As Exception
                    ' LocalBackupPath is empty when the tombstones were already empty. The restore
                    ' then does nothing, and the merged local file stays while the message still
                    ' reports the failed upload.
                    RestoreLocalFromBackupSafe(
                    localVaultFilePath,
                    result.LocalBackupPath)

                    result.Success = False
                    result.Message =
                    "Online-Upload der bereinigten Vault ist fehlgeschlagen. " &
                    "Die lokale Vault-Datei wurde aus der Sicherung wiederhergestellt: " &
                    uploadEx.Message
                End Try

                Return result

            Finally
                SecureZeroSafe(onlineBytes)
            End Try
        End Function

        ''' <summary>
        ''' FTP adoption. It fails if the remote file is missing; otherwise it downloads the file
        ''' and hands the bytes to AdoptOnlineBytesAsLocalFile, which checks them and writes them
        ''' over the local file.
        ''' </summary>
        Private Shared Function AdoptFtpVaultAsLocal(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim remoteFilePath As String =
        CombineFtpRemotePath(
            NormalizeFtpRemoteFolder(storage.OnlineRemotePath),
            onlineFileName)

            Dim remoteFileUri As Uri =
        BuildFtpUri(storage, remoteFilePath)

            Dim onlineBytes As Byte() = Nothing

            Try
                If Not FtpFileExists(storage, remoteFileUri) Then
                    Return New PasswordVaultOnlineSyncResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remoteFilePath,
                    .Message = "Online-Tresor wurde nicht gefunden."
                }
                End If

                onlineBytes =
                DownloadFtpFileToBytes(
                storage,
                remoteFileUri)

                ' The returned result is computed before Finally zeroes onlineBytes. The bytes are
                ' already on disk by then, so the clearing cannot affect the written file.
                Return AdoptOnlineBytesAsLocalFile(
                localVaultFilePath,
                onlineBytes,
                masterPasswordBytes,
                remoteFilePath)

            Finally
                SecureZeroSafe(onlineBytes)
            End Try
        End Function

        ''' <summary>
        ''' Creates one FtpWebRequest per command with the stored user name and password (null
        ''' becomes ""). Binary mode keeps the encrypted file byte-exact, and passive mode is used
        ''' for the data connection.
        ''' </summary>
        Private Shared Function CreateFtpRequest(
        storage As StorageSettings,
        uri As Uri,
        method As String) As FtpWebRequest
            Dim request As FtpWebRequest =
        DirectCast(WebRequest.Create(uri), FtpWebRequest)

            request.Method = method
            request.Credentials =
        New NetworkCredential(
            storage.OnlineUserName,
            If(storage.OnlinePassword, String.Empty))
            ' SSL is enabled only for the exact protocol text "FTPS" (trimmed, any case). "FTP"
            ' and an empty protocol use an unencrypted connection.
            request.EnableSsl =
        String.Equals(
            If(storage.OnlineProtocol, String.Empty).Trim(),
            "FTPS",
            StringComparison.OrdinalIgnoreCase)
            request.UseBinary = True
            request.UsePassive = True
            ' KeepAlive False closes the control connection after each request, so no session from
            ' an earlier call stays open between the SIZE, MKD, STOR and RETR requests.
            request.KeepAlive = False
            ' Both timeouts are 30,000 ms. A stalled server then ends in a WebException or
            ' IOException that the dispatcher turns into a failed result.
            request.Timeout = 30000
            request.ReadWriteTimeout = 30000

            Return request
        End Function

        ''' <summary>
        ''' Tests for the file with the FTP SIZE command. Any successful reply means the file
        ''' exists, reply 550 (ActionNotTakenFileUnavailable) means it does not, and every other
        ''' error is rethrown, so an authentication or network failure is not mistaken for
        ''' "missing".
        ''' </summary>
        Private Shared Function FtpFileExists(
    storage As StorageSettings,
    remoteFileUri As Uri) As Boolean
            Try
                Dim request As FtpWebRequest =
            CreateFtpRequest(
                storage,
                remoteFileUri,
                "SIZE")

                ' The response is only opened and disposed; its value is not needed.
                Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                    Return True
                End Using

            Catch ex As WebException
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)

                ' Only a 550 reply is read as "file missing". The error response is closed before
                ' returning.
                If response IsNot Nothing AndAlso
               response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                    response.Close()

                    Return False
                End If

                If response IsNot Nothing Then
                    response.Close()
                End If

                ' Rethrows with the original stack. The calling dispatcher reports the message.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Creates the remote folder level by level with MKD: "/a/b" sends MKD for "/a" and then
        ''' for "/a/b". Errors are swallowed, because an existing folder also answers with an error.
        ''' The root "/" needs nothing.
        ''' </summary>
        Private Shared Sub EnsureFtpDirectoryExists(
    storage As StorageSettings,
    remoteFolder As String)
            Dim normalizedFolder As String =
        NormalizeFtpRemoteFolder(remoteFolder)

            If normalizedFolder = "/" Then
                Return
            End If

            Dim currentPath As String = "/"

            ' Empty segments are filtered out, so "/a//b" still yields just the parts "a" and "b".
            For Each part As String In
            normalizedFolder.
                Split("/"c).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value))

                currentPath = CombineFtpRemotePath(currentPath, part)

                Dim directoryUri As Uri =
                BuildFtpUri(storage, currentPath)

                ' Each level gets its own request, because FtpWebRequest carries one command per
                ' request.
                Try
                    Dim request As FtpWebRequest =
                    CreateFtpRequest(
                        storage,
                        directoryUri,
                        "MKD")

                    Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                        ' Ordner erstellt.
                    End Using

                Catch ex As WebException
                    ' Der Ordner existiert in den meisten FTP-Servern bereits.
                    ' Falls nicht, schlägt der Datei-Upload danach sichtbar fehl.
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Uploads the local file with STOR, replacing the remote file. The content length is set
        ''' from the file size, the bytes are streamed, and the final response is awaited so that
        ''' server-side errors surface as exceptions here.
        ''' </summary>
        Private Shared Sub UploadFtpFile(
    storage As StorageSettings,
    remoteFileUri As Uri,
    localVaultFilePath As String)
            Dim request As FtpWebRequest =
        CreateFtpRequest(
            storage,
            remoteFileUri,
            "STOR")

            Using localStream As FileStream = File.OpenRead(localVaultFilePath)
                ' ContentLength is set before the request stream is opened, so the whole file
                ' length is declared before the upload.
                request.ContentLength =
                    localStream.Length

                Using requestStream As Stream = request.GetRequestStream()
                    localStream.CopyTo(requestStream)
                End Using
            End Using

            ' With FtpWebRequest, the transfer is confirmed only once GetResponse returns. Errors
            ' reported by the server after the data was sent surface at this call.
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                ' FTP-Upload abgeschlossen.
            End Using
        End Sub

        ''' <summary>
        ''' Downloads the remote file with RETR straight into memory, never to a temporary file, so
        ''' the encrypted vault is read without touching disk. The size limit applies while reading.
        ''' </summary>
        Private Shared Function DownloadFtpFileToBytes(
    storage As StorageSettings,
    remoteFileUri As Uri) As Byte()
            Dim request As FtpWebRequest =
        CreateFtpRequest(
            storage,
            remoteFileUri,
            "RETR")

            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    If responseStream Is Nothing Then
                        Throw New IOException("Online-Datei konnte nicht als Stream gelesen werden.")
                    End If

                    ' ReadStreamToLimitedBytes stops as soon as the limit is exceeded, instead of
                    ' buffering an oversized file first.
                    Return ReadStreamToLimitedBytes(responseStream)
                End Using
            End Using
        End Function

        Private Shared Function BuildFtpUri(
       storage As StorageSettings,
       remotePath As String) As Uri
            Dim escapedRemotePath As String =
           EscapeFtpRemotePath(remotePath)

            Dim uriText As String =
           "ftp://" &
           storage.OnlineHost.Trim() &
           ":" &
           storage.OnlinePort.ToString(CultureInfo.InvariantCulture) &
           escapedRemotePath

            Return New Uri(uriText)
        End Function

#End Region

#Region "SFTP"

        ''' <summary>
        ''' SFTP variant of the existence check, using a reflected SSH.NET SftpClient. It connects,
        ''' checks Exists, and if the file is missing creates the folders, uploads the local file
        ''' and checks again. The client is disconnected and disposed in Finally.
        ''' </summary>
        Private Shared Function EnsureSftpVaultExists(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String) As PasswordVaultOnlineEnsureResult
            Dim normalizedFolder As String =
            NormalizeSftpRemoteFolder(storage.OnlineRemotePath)

            Dim remoteFilePath As String =
            CombineSftpRemotePath(normalizedFolder, onlineFileName)

            Dim result As New PasswordVaultOnlineEnsureResult() With {
            .RemoteDisplayPath = remoteFilePath
        }

            Dim client As Object = Nothing

            Try
                ' The client is created and connected inside Try, so a failed connect still goes
                ' through DisposeSftpClient.
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")

                ' Exists returns Object through reflection. CBool converts it back to a Boolean.
                Dim exists As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        remoteFilePath))

                If exists Then
                    result.Success = True
                    result.ExistsAlready = True
                    result.Created = False
                    result.Message = "Online-Datei ist bereits vorhanden."

                    Return result
                End If

                EnsureSftpDirectoryExists(
                    client,
                    normalizedFolder)

                ' The third argument True allows overwriting. The file is absent at this point, so
                ' nothing is replaced.
                Using localStream As FileStream = File.OpenRead(localVaultFilePath)
                    InvokeObject(
                        client,
                        "UploadFile",
                        localStream,
                        remoteFilePath,
                        True)
                End Using

                Dim existsAfterUpload As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        remoteFilePath))

                If Not existsAfterUpload Then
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
        ''' SFTP sync, with the same flow as SyncFtpVault. An initial upload happens when the remote
        ''' file is missing; otherwise the file is downloaded into memory, merged, and the local
        ''' file re-uploaded when needed. One connection serves all steps.
        ''' </summary>
        Private Shared Function SyncSftpVault(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim normalizedFolder As String =
            NormalizeSftpRemoteFolder(storage.OnlineRemotePath)

            Dim remoteFilePath As String =
            CombineSftpRemotePath(normalizedFolder, onlineFileName)

            Dim client As Object = Nothing
            Dim onlineBytes As Byte() = Nothing

            Try
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")

                Dim exists As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        remoteFilePath))

                ' First-time path, with no merge. Success reflects whether the server reports the
                ' file after the upload.
                If Not exists Then
                    EnsureSftpDirectoryExists(
                        client,
                        normalizedFolder)

                    Using localStream As FileStream = File.OpenRead(localVaultFilePath)
                        InvokeObject(
                            client,
                            "UploadFile",
                            localStream,
                            remoteFilePath,
                            True)
                    End Using

                    ' Exists is called again here, as the post-upload confirmation.
                    Dim initialResult As New PasswordVaultOnlineSyncResult() With {
                    .Success =
                    CBool(
                        InvokeFunction(
                            client,
                            "Exists",
                            remoteFilePath)),
                    .ExistsAlready = False,
                    .Created = True,
                    .RemoteDisplayPath = remoteFilePath,
                    .Message = "Online-Datei wurde initial erstellt."
                }

                    If Not initialResult.Success Then
                        initialResult.Message =
                        "Online-Datei wurde hochgeladen, konnte danach aber nicht bestätigt werden."
                    End If

                    Return initialResult
                End If

                ' DownloadFile writes into the MemoryStream. ToLimitedByteArray then rejects empty
                ' or oversized files before anything is decrypted.
                Using memory As New MemoryStream()
                    InvokeObject(
                        client,
                        "DownloadFile",
                        remoteFilePath,
                        memory)

                    onlineBytes =
                    ToLimitedByteArray(memory)
                End Using

                Dim result As PasswordVaultOnlineSyncResult =
                MergeOnlineBytesIntoLocalFile(
                    localVaultFilePath,
                    onlineBytes,
                    masterPasswordBytes,
                    remoteFilePath)

                ' Uploads the whole saved local file with overwrite, exactly as the FTP path does
                ' after a merge.
                If result.Success AndAlso
               result.OnlineUploadRequired Then
                    Using localStream As FileStream = File.OpenRead(localVaultFilePath)
                        InvokeObject(
                            client,
                            "UploadFile",
                            localStream,
                            remoteFilePath,
                            True)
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
        ''' SFTP tombstone cleanup, mirroring CleanupFtpTombstones: require the remote file,
        ''' download it, merge and clean locally, upload, and restore the local backup if the upload
        ''' throws.
        ''' </summary>
        Private Shared Function CleanupSftpTombstones(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultMaintenanceResult
            Dim remoteFilePath As String =
        CombineSftpRemotePath(
            NormalizeSftpRemoteFolder(storage.OnlineRemotePath),
            onlineFileName)

            Dim client As Object = Nothing
            Dim onlineBytes As Byte() = Nothing
            Dim result As PasswordVaultMaintenanceResult = Nothing

            Try
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")

                Dim exists As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        remoteFilePath))

                ' A missing online vault is reported without any local change.
                If Not exists Then
                    Return New PasswordVaultMaintenanceResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remoteFilePath,
                    .Message = "Online-Vault wurde nicht gefunden. Löschhistorie wurde nicht bereinigt."
                }
                End If

                Using memory As New MemoryStream()
                    InvokeObject(
                    client,
                    "DownloadFile",
                    remoteFilePath,
                    memory)

                    onlineBytes =
                    ToLimitedByteArray(memory)
                End Using

                result =
                CleanupOnlineBytesAndLocalFile(
                    localVaultFilePath,
                    onlineBytes,
                    masterPasswordBytes,
                    remoteFilePath)

                ' Same skip rule as the FTP version: nothing is uploaded after a failure or when
                ' neither a merge difference nor a cleanup occurred.
                If result Is Nothing OrElse
               Not result.Success OrElse
               (Not result.OnlineUploadRequired AndAlso
                result.CleanedTombstoneCount <= 0) Then

                    Return result
                End If

                ' Upload errors are caught separately, so the local file can be put back before
                ' the result is returned as failed.
                Try
                    Using localStream As FileStream = File.OpenRead(localVaultFilePath)
                        InvokeObject(
                        client,
                        "UploadFile",
                        localStream,
                        remoteFilePath,
                        True)
                    End Using

                    result.OnlineUploaded = True

                    If result.CleanedTombstoneCount > 0 Then
                        result.Message =
                        "Löschhistorie lokal und online bereinigt: " &
                        result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                        " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                    Else
                        result.Message =
                        "Online-Stand nach vorherigem Abgleich aktualisiert. Löschhistorie war bereits leer."
                    End If

                Catch uploadEx As Exception
                    ' The restore uses the pre-cleanup backup. An empty backup path, when no
                    ' tombstones were cleared, leaves the local file unchanged.
                    RestoreLocalFromBackupSafe(
                    localVaultFilePath,
                    result.LocalBackupPath)

                    result.Success = False
                    result.Message =
                    "Online-Upload der bereinigten Vault ist fehlgeschlagen. " &
                    "Die lokale Vault-Datei wurde aus der Sicherung wiederhergestellt: " &
                    uploadEx.Message
                End Try

                Return result

            Finally
                SecureZeroSafe(onlineBytes)
                DisposeSftpClient(client)
            End Try
        End Function

        ''' <summary>
        ''' SFTP adoption: connect, require the remote file, download it with the size limit, then
        ''' let AdoptOnlineBytesAsLocalFile check it and overwrite the local file.
        ''' </summary>
        Private Shared Function AdoptSftpVaultAsLocal(
    storage As StorageSettings,
    onlineFileName As String,
    localVaultFilePath As String,
    masterPasswordBytes As Byte()) As PasswordVaultOnlineSyncResult
            Dim remoteFilePath As String =
        CombineSftpRemotePath(
            NormalizeSftpRemoteFolder(storage.OnlineRemotePath),
            onlineFileName)

            Dim client As Object = Nothing
            Dim onlineBytes As Byte() = Nothing

            Try
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")

                Dim exists As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        remoteFilePath))

                If Not exists Then
                    Return New PasswordVaultOnlineSyncResult() With {
                    .Success = False,
                    .RemoteDisplayPath = remoteFilePath,
                    .Message = "Online-Tresor wurde nicht gefunden."
                }
                End If

                Using memory As New MemoryStream()
                    InvokeObject(
                    client,
                    "DownloadFile",
                    remoteFilePath,
                    memory)

                    onlineBytes =
                    ToLimitedByteArray(memory)
                End Using

                ' The result is produced before Finally zeroes the buffer and disposes the client.
                Return AdoptOnlineBytesAsLocalFile(
                localVaultFilePath,
                onlineBytes,
                masterPasswordBytes,
                remoteFilePath)

            Finally
                SecureZeroSafe(onlineBytes)
                DisposeSftpClient(client)
            End Try
        End Function

        ''' <summary>
        ''' Creates an SSH.NET SftpClient through reflection, so the assembly is only needed when
        ''' SFTP is used. Without a key path, the (host, port, user, password) constructor is used.
        ''' With a key, a ConnectionInfo carrying only private-key authentication is built and the
        ''' password is not used. Either client is passed through SftpHostKeyTrust.Attach together
        ''' with host and port.
        ''' </summary>
        Private Shared Function CreateSftpClient(
        storage As StorageSettings) As Object
            ' If the assembly is not available, SFTP fails with an explanatory exception instead
            ' of a type-load error.
            Dim sftpClientType As Type =
            ResolveType("Renci.SshNet.SftpClient, Renci.SshNet")

            If sftpClientType Is Nothing Then
                Throw New InvalidOperationException(
                "SFTP benötigt das NuGet-Paket SSH.NET (Renci.SshNet).")
            End If

            Dim host As String =
            storage.OnlineHost.Trim()

            Dim port As Integer =
            storage.OnlinePort

            Dim userName As String =
            storage.OnlineUserName.Trim()

            Dim password As String =
            If(storage.OnlinePassword, String.Empty)

            Dim privateKeyPath As String =
            If(storage.SshPrivateKeyPath, String.Empty).Trim()

            ' Password mode. ValidateArguments already ensured that either a password or a key is
            ' set for SFTP.
            If String.IsNullOrWhiteSpace(privateKeyPath) Then
                Return SftpHostKeyTrust.Attach(
                Activator.CreateInstance(
                sftpClientType,
                host,
                port,
                userName,
                password),
                host,
                port)
            End If

            ' All four key-authentication types must resolve, or the method stops with one message
            ' rather than failing later on a null Type.
            Dim privateKeyFileType As Type =
            ResolveType("Renci.SshNet.PrivateKeyFile, Renci.SshNet")

            Dim privateKeyAuthType As Type =
            ResolveType("Renci.SshNet.PrivateKeyAuthenticationMethod, Renci.SshNet")

            Dim connectionInfoType As Type =
            ResolveType("Renci.SshNet.ConnectionInfo, Renci.SshNet")

            Dim authMethodType As Type =
            ResolveType("Renci.SshNet.AuthenticationMethod, Renci.SshNet")

            If privateKeyFileType Is Nothing OrElse
           privateKeyAuthType Is Nothing OrElse
           connectionInfoType Is Nothing OrElse
           authMethodType Is Nothing Then

                Throw New InvalidOperationException(
                "SSH.NET wurde gefunden, aber die benötigten SFTP-Typen konnten nicht geladen werden.")
            End If

            Dim passphrase As String =
            If(storage.SshPrivateKeyPassphrase, String.Empty)

            Dim privateKeyFile As Object

            ' A blank passphrase selects the single-argument PrivateKeyFile constructor. Wrapping
            ' the path in New Object() makes it the one constructor argument.
            If String.IsNullOrWhiteSpace(passphrase) Then
                privateKeyFile =
                Activator.CreateInstance(
                privateKeyFileType,
                New Object() {privateKeyPath})
            Else
                privateKeyFile =
                Activator.CreateInstance(
                privateKeyFileType,
                privateKeyPath,
                passphrase)
            End If

            ' Array.CreateInstance builds a real PrivateKeyFile[] rather than Object[].
            ' Reflection-based constructor matching needs the element type to match the parameter.
            Dim privateKeyFilesArray As Array =
            Array.CreateInstance(privateKeyFileType, 1)

            privateKeyFilesArray.SetValue(
                privateKeyFile,
                0)

            ' Explicit argument arrays keep each typed array as a single constructor argument,
            ' instead of letting it be read as the whole argument list.
            Dim keyAuth As Object =
            Activator.CreateInstance(
            privateKeyAuthType,
            New Object() {userName, privateKeyFilesArray})

            Dim authMethods As Array =
            Array.CreateInstance(authMethodType, 1)

            authMethods.SetValue(
                keyAuth,
                0)

            ' The AuthenticationMethod[] holds just the key method, so the ConnectionInfo
            ' authenticates with the key alone.
            Dim connectionInfo As Object =
            Activator.CreateInstance(
            connectionInfoType,
            New Object() {host, port, userName, authMethods})

            ' Host and port are passed alongside the client; SftpHostKeyTrust.Attach receives them
            ' together with the new client.
            Return SftpHostKeyTrust.Attach(
            Activator.CreateInstance(
            sftpClientType,
            New Object() {connectionInfo}),
            host,
            port)
        End Function

        ''' <summary>
        ''' Creates missing SFTP folders one level at a time, checking Exists first. Absolute paths
        ''' keep their leading slash: "/srv/v" checks "/srv" and then "/srv/v", while relative
        ''' "data/v" checks "data" and then "data/v". The folders "." and "/" need nothing.
        ''' </summary>
        Private Shared Sub EnsureSftpDirectoryExists(
    client As Object,
    remoteFolder As String)
            Dim normalizedFolder As String =
        NormalizeSftpRemoteFolder(remoteFolder)

            If normalizedFolder = "." OrElse
           normalizedFolder = "/" Then

                Return
            End If

            ' The starting prefix decides whether the built paths stay absolute or relative to the
            ' login directory.
            Dim currentPath As String =
        If(normalizedFolder.StartsWith("/", StringComparison.Ordinal),
           "/",
           String.Empty)

            For Each part As String In
            normalizedFolder.
                Split("/"c).
                Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso
                                      value <> ".")

                ' The first segment is attached without a doubled slash. Later segments are
                ' appended with "/".
                If String.IsNullOrWhiteSpace(currentPath) OrElse
               currentPath = "/" Then

                    currentPath =
                    If(currentPath = "/", "/" & part, part)
                Else
                    currentPath = currentPath & "/" & part
                End If

                ' Only missing levels are created. Unlike the FTP version, an error from
                ' CreateDirectory is not swallowed.
                Dim exists As Boolean =
                CBool(
                    InvokeFunction(
                        client,
                        "Exists",
                        currentPath))

                If Not exists Then
                    InvokeObject(
                        client,
                        "CreateDirectory",
                        currentPath)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Disconnects and disposes a reflected client, ignoring disconnect errors so that Dispose
        ''' still runs. A null client, when creation failed, is ignored.
        ''' </summary>
        Private Shared Sub DisposeSftpClient(client As Object)
            If client Is Nothing Then
                Return
            End If

            Try
                ' Disconnect can throw if the connection never opened or already dropped.
                ' Swallowing it keeps the original error from the Try block as the reported one.
                InvokeObject(client, "Disconnect")

            Catch
                ' Verbindung war eventuell bereits beendet.
            End Try

            ' The client is disposed through IDisposable when it implements it, so no compile-time
            ' reference to SSH.NET is needed.
            Dim disposable As IDisposable =
            TryCast(client, IDisposable)

            If disposable IsNot Nothing Then
                disposable.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Copies a network stream into memory in 64 KiB reads. It throws as soon as the running
        ''' total passes MaxOnlineVaultBytes, so no more than one buffer beyond the limit is read.
        ''' An empty stream yields an empty array, not an exception.
        ''' </summary>
        Private Shared Function ReadStreamToLimitedBytes(
    source As Stream) As Byte()
            Using memory As New MemoryStream()
                ' Dim readBuffer(65535) declares upper bound 65535, which is 65,536 bytes per
                ' read.
                Dim readBuffer(65535) As Byte
                Dim totalReadBytes As Long = 0
                Dim readBytes As Integer

                Do
                    readBytes = source.Read(readBuffer, 0, readBuffer.Length)

                    If readBytes <= 0 Then
                        Exit Do
                    End If

                    totalReadBytes += readBytes

                    ' Checked before writing, so the memory stream never holds more than the
                    ' limit.
                    If totalReadBytes > MaxOnlineVaultBytes Then
                        Throw New InvalidDataException("Online-Datei ist ungewöhnlich groß.")
                    End If

                    memory.Write(readBuffer, 0, readBytes)
                Loop

                Return memory.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Checks a filled MemoryStream before copying it out. Null, zero-length and oversized
        ''' streams each throw InvalidDataException, which the dispatcher reports as a failed
        ''' result.
        ''' </summary>
        Private Shared Function ToLimitedByteArray(memory As MemoryStream) As Byte()
            If memory Is Nothing Then
                Throw New InvalidDataException("Online-Datei konnte nicht in den RAM geladen werden.")
            End If

            ' On the SFTP paths an empty remote file fails here, before decryption is attempted.
            If memory.Length <= 0 Then
                Throw New InvalidDataException("Online-Datei ist leer.")
            End If

            If memory.Length > MaxOnlineVaultBytes Then
                Throw New InvalidDataException("Online-Datei ist ungewöhnlich groß.")
            End If

            Return memory.ToArray()
        End Function

        ''' <summary>
        ''' Overwrites a byte buffer with zeros once it is no longer needed. Null is ignored and any
        ''' error is swallowed, so cleanup inside Finally cannot hide the real exception.
        ''' </summary>
        Private Shared Sub SecureZeroSafe(value As Byte())
            If value Is Nothing Then
                Return
            End If

            Try
                Array.Clear(value, 0, value.Length)
            Catch
                ' Best-Effort-Bereinigung.
            End Try
        End Sub

#End Region

#Region "Remote Paths"

        ''' <summary>
        ''' Normalises an FTP folder to an absolute path with forward slashes and no trailing slash.
        ''' " vault\sub/ " becomes "/vault/sub", and blank input becomes "/", the root, which is
        ''' kept as it is.
        ''' </summary>
        Private Shared Function NormalizeFtpRemoteFolder(value As String) As String
            Dim result As String =
        If(value, String.Empty).Trim().Replace("\"c, "/"c)

            If String.IsNullOrWhiteSpace(result) Then
                Return "/"
            End If

            If Not result.StartsWith("/", StringComparison.Ordinal) Then
                result = "/" & result
            End If

            If result.Length > 1 AndAlso
           result.EndsWith("/", StringComparison.Ordinal) Then
                result = result.TrimEnd("/"c)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Normalises an SFTP folder but keeps it relative when it was given relative. Backslashes
        ''' become "/", repeated slashes collapse, and a trailing slash is removed. For example
        ''' "a//b/" gives "a/b", "///" gives "/", and blank input gives ".", the login directory.
        ''' </summary>
        Private Shared Function NormalizeSftpRemoteFolder(value As String) As String
            Dim result As String =
        If(value, String.Empty).Trim().Replace("\"c, "/"c)

            If String.IsNullOrWhiteSpace(result) Then
                Return "."
            End If

            ' Repeated until no "//" remains, because one Replace pass turns "///" into "//".
            Do While result.Contains("//")
                result = result.Replace("//", "/")
            Loop

            ' The root "/" is kept. Any other path loses its trailing slash, so "/srv/" becomes
            ' "/srv".
            If result <> "/" Then
                result = result.TrimEnd("/"c)
            End If

            If String.IsNullOrWhiteSpace(result) Then
                Return "."
            End If

            Return result
        End Function

        ''' <summary>
        ''' Joins a normalised FTP folder and a file name. Backslashes in the name become "/" and
        ''' leading slashes are stripped. For example ("/data", "\v.hpv") gives "/data/v.hpv", ("/",
        ''' "v.hpv") gives "/v.hpv", and a blank name returns the folder itself.
        ''' </summary>
        Private Shared Function CombineFtpRemotePath(folder As String, name As String) As String
            Dim normalizedFolder As String =
        NormalizeFtpRemoteFolder(folder)

            Dim normalizedName As String =
        If(name, String.Empty).Trim().Replace("\"c, "/"c).TrimStart("/"c)

            If String.IsNullOrWhiteSpace(normalizedName) Then
                Return normalizedFolder
            End If

            ' The root is special-cased so the result is "/v.hpv" and not "//v.hpv".
            If normalizedFolder = "/" Then
                Return "/" & normalizedName
            End If

            Return normalizedFolder & "/" & normalizedName
        End Function

        ''' <summary>
        ''' Joins an SFTP folder and a name the same way, but "." yields the bare name. For example
        ''' (".", "v.hpv") gives "v.hpv", which resolves against the login directory.
        ''' </summary>
        Private Shared Function CombineSftpRemotePath(folder As String, name As String) As String
            Dim normalizedFolder As String =
        NormalizeSftpRemoteFolder(folder)

            Dim normalizedName As String =
        If(name, String.Empty).Trim().Replace("\"c, "/"c).TrimStart("/"c)

            If String.IsNullOrWhiteSpace(normalizedName) Then
                Return normalizedFolder
            End If

            ' A relative name is returned without a "./" prefix; the server resolves it against
            ' the working directory anyway.
            If normalizedFolder = "." Then
                Return normalizedName
            End If

            If normalizedFolder = "/" Then
                Return "/" & normalizedName
            End If

            Return normalizedFolder.TrimEnd("/"c) & "/" & normalizedName
        End Function

        ''' <summary>
        ''' Percent-escapes each path segment for the FTP URI and drops empty segments. "/my
        ''' folder/a b.hpv" becomes "/my%20folder/a%20b.hpv". Characters such as "#" or "?" in a
        ''' name are therefore not read as URI syntax.
        ''' </summary>
        Private Shared Function EscapeFtpRemotePath(remotePath As String) As String
            Dim parts As String() =
        CombineFtpRemotePath("/", If(remotePath, String.Empty)).Split("/"c)

            Dim escapedParts As IEnumerable(Of String) =
        parts.
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            Select(Function(part) Uri.EscapeDataString(part))

            Return "/" & String.Join("/", escapedParts)
        End Function

#End Region

#Region "Reflection"

        ''' <summary>
        ''' Finds a type by assembly-qualified name. It first uses Type.GetType, which can also load
        ''' the assembly, and otherwise searches already-loaded assemblies for the plain type name.
        ''' It returns Nothing instead of throwing when neither finds it.
        ''' </summary>
        Private Shared Function ResolveType(assemblyQualifiedName As String) As Type
            Dim directType As Type =
        Type.GetType(
            assemblyQualifiedName,
            throwOnError:=False)

            If directType IsNot Nothing Then
                Return directType
            End If

            ' The part before the first comma is the full type name, for example
            ' "Renci.SshNet.SftpClient" without the assembly part.
            Dim typeName As String =
        assemblyQualifiedName.Split(","c)(0)

            For Each loadedAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim foundType As Type =
                loadedAssembly.GetType(
                    typeName,
                    throwOnError:=False)

                If foundType IsNot Nothing Then
                    Return foundType
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Calls a public instance method by name through reflection and discards the return value.
        ''' OptionalParamBinding lets calls omit trailing optional parameters.
        ''' </summary>
        Private Shared Sub InvokeObject(
        target As Object,
        methodName As String,
        ParamArray args As Object())
            Try
                target.GetType().InvokeMember(
                methodName,
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.OptionalParamBinding,
                Nothing,
                target,
                args)

            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                ' Rethrows the method's own exception instead of the reflection wrapper, so
                ' messages from the SFTP library reach the user directly.
                Throw ex.InnerException
            End Try
        End Sub

        ''' <summary>
        ''' Same reflective call as InvokeObject, but returns the method's result as Object, for
        ''' example the Boolean from Exists. The exception unwrapping is the same.
        ''' </summary>
        Private Shared Function InvokeFunction(
        target As Object,
        methodName As String,
        ParamArray args As Object()) As Object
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

#End Region
    End Class
End Namespace
