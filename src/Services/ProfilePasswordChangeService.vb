' Changes the logged-in profile's password in two phases, and recovers from a change that was
' interrupted. PreparePasswordChange runs the preflight and builds a profile candidate with a new
' root secret. Unless profile-only mode is set, it also re-wraps copies of every linked local and
' online vault into temp files named after the transaction. CommitPreparedPasswordChange verifies
' everything again, moves the old files to rename artifacts and the candidates onto the active
' names, and ends by renaming the profile rename file to a cleanup marker. Every artifact name
' embeds one GUID-formatted transaction id, and the login-time recovery methods scan for that id.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Core

Namespace Services

    ''' <summary>
    ''' Zentraler Koordinator für vorbereiteten, vollständigen Profilpasswort-Wechsel.
    '''
    ''' Vertrag:
    '''   - Prepare verändert aktive Original- und Key-Dateien nicht und vergibt ein neues RootSecret.
    '''   - Commit schaltet Profil und alle eingebundenen Vaults über Rename/Activation/Delete-Cleanup atomar um.
    '''   - Bei Fehlern bleiben die bestehenden Transaktionsdateien für den Login-Recovery-Dialog erhalten.
    '''   - Nur-Profil-Modus ändert ausschließlich die Profil-Hülle; Tresore werden exakt vom Profil-Recovery erfasst.
    ''' </summary>
    Public NotInheritable Class ProfilePasswordChangeService

        ''' <summary>
        ''' Private constructor; the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes a log entry with a fixed prefix. Blank messages are dropped, and any exception
        ''' from logging is swallowed, so a logging failure cannot abort a password change step.
        ''' </summary>
        Private Shared Sub WriteChangeLog(message As String)
            If String.IsNullOrWhiteSpace(message) Then Return
            Try
                LogService.Add("Profilpasswort | " & message)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Upper bound for a downloaded online vault: 64 × 1024 × 1024 = 67,108,864 bytes.
        ''' ReadStreamToLimitedBytes enforces it for FTP and ToLimitedByteArray for SFTP.
        ''' </summary>
        Private Const MaxOnlineVaultBytes As Long = 64L * 1024L * 1024L

        ''' <summary>
        ''' Lists the profiles to offer at login, mapping each leftover transaction artifact back to
        ''' its logical profile path so an interrupted change still shows the profile once. A
        ''' missing folder is created and yields an empty list. Any exception also yields an empty
        ''' list rather than a partial one. The result is deduplicated and sorted
        ''' case-insensitively.
        ''' </summary>
        Public Shared Function GetLoginProfilePaths(profilesFolder As String) As List(Of String)
            Dim result As New List(Of String)()

            If String.IsNullOrWhiteSpace(profilesFolder) Then Return result

            Try
                If Not Directory.Exists(profilesFolder) Then
                    Directory.CreateDirectory(profilesFolder)
                    Return result
                End If

                ' The '*.hpf' pattern also matches artifacts such as
                ' 'Work.rename.<id>.profile.tmp.hpf', because those keep the profile extension at
                ' the end.
                For Each fullPath In Directory.GetFiles(profilesFolder, "*.hpf", SearchOption.TopDirectoryOnly)
                    ' A plain profile file returns an empty string here and falls back to its own
                    ' path. An artifact of 'Work' maps to '<folder>\Work.hpf'.
                    Dim logicalPath As String = TryGetLogicalProfilePathFromArtifact(fullPath)
                    If String.IsNullOrWhiteSpace(logicalPath) Then logicalPath = fullPath
                    ' Linear duplicate check. When an artifact and its active profile both exist,
                    ' they resolve to the same logical path, and only the first is kept.
                    If Not result.Any(Function(x) String.Equals(x, logicalPath, StringComparison.OrdinalIgnoreCase)) Then
                        result.Add(logicalPath)
                    End If
                Next
            Catch
                Return New List(Of String)()
            End Try

            Return result.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        End Function
        ''' <summary>
        ''' Liefert den Profil-Pfad, der vor dem Öffnen verarbeitet werden muss.
        ''' Bei unterbrochenem Commit (Rollback-Modus) ist dies der alte Rename-Stand; sonst bleibt der reguläre Profil-Pfad bestehen.
        ''' </summary>
        Public Shared Function GetProfileInspectionPathForLogin(profilePath As String) As String
            ' A null or blank input is returned unchanged.
            If String.IsNullOrWhiteSpace(profilePath) Then Return profilePath

            Dim recoveryInfo As ProfilePasswordChangeRecoveryInfo = Nothing
            Dim failureReason As String = Nothing

            ' Only a Rollback-mode recovery with an existing rename file redirects to that file,
            ' which holds the old profile state that Commit moved aside. When detection fails,
            ' recovery is not required, or the mode is CleanupOnly, the regular profile path is
            ' inspected.
            If TryDetectLoginRecovery(profilePath, recoveryInfo, failureReason) AndAlso
               recoveryInfo IsNot Nothing AndAlso
               recoveryInfo.Required AndAlso
               recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.Rollback AndAlso
               Not String.IsNullOrWhiteSpace(recoveryInfo.ProfileRenameFilePath) AndAlso
               File.Exists(recoveryInfo.ProfileRenameFilePath) Then
                Return recoveryInfo.ProfileRenameFilePath
            End If

            Return profilePath
        End Function

        ''' <summary>
        ''' Inspects the profile folder for transaction artifacts without changing any file. Returns
        ''' True with Required False when there are none, and True with a filled recoveryInfo when
        ''' exactly one transaction id is present. Returns False with a reason for a blank path,
        ''' several ids, contradictory artifacts or any exception. recoveryInfo is assigned even
        ''' when False is returned.
        ''' </summary>
        Public Shared Function TryDetectLoginRecovery(profilePath As String,
                                                      ByRef recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                      ByRef failureReason As String) As Boolean
            recoveryInfo = New ProfilePasswordChangeRecoveryInfo() With {.ProfilePath = If(profilePath, String.Empty)}
            failureReason = Nothing

            If String.IsNullOrWhiteSpace(profilePath) Then
                failureReason = "Profilpfad fehlt."
                Return False
            End If

            Try
                ' Each call returns (transactionId, path) pairs for files named
                ' '<base>.<state>.<id>.profile.tmp<ext>' that sit next to the profile.
                Dim passwordChangeArtifacts = FindProfileArtifacts(profilePath, "passwordchange")
                Dim renameArtifacts = FindProfileArtifacts(profilePath, "rename")
                Dim recoverArtifacts = FindProfileArtifacts(profilePath, "recover")
                Dim cleanupArtifacts = FindProfileArtifacts(profilePath, "cleanup")

                Dim allArtifacts = passwordChangeArtifacts _
                    .Concat(renameArtifacts) _
                    .Concat(recoverArtifacts) _
                    .Concat(cleanupArtifacts) _
                    .ToList()

                If allArtifacts.Count = 0 Then
                    recoveryInfo.Required = False
                    Return True
                End If

                ' Ids are compared case-insensitively. Artifacts from two different transactions
                ' give a count of 2 and block automatic recovery instead of guessing which one is
                ' current.
                Dim transactionIds = allArtifacts.Select(Function(x) x.Key).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                If transactionIds.Count <> 1 Then
                    failureReason = "Mehrere unvollständige Passwortwechsel wurden für dasselbe Profil gefunden. Automatische Wiederherstellung wurde aus Sicherheitsgründen nicht gestartet."
                    Return False
                End If

                Dim transactionId As String = transactionIds(0)
                recoveryInfo.TransactionId = transactionId
                recoveryInfo.ProfileCandidateFilePath = GetArtifactPath(passwordChangeArtifacts, transactionId)
                recoveryInfo.ProfileRenameFilePath = GetArtifactPath(renameArtifacts, transactionId)
                recoveryInfo.ProfileRecoverFilePath = GetArtifactPath(recoverArtifacts, transactionId)
                recoveryInfo.ProfileCleanupFilePath = GetArtifactPath(cleanupArtifacts, transactionId)
                ' The profile-only marker is not among the scanned artifacts. Its existence is
                ' probed through its derived path, so a marker alone never makes recovery
                ' required.
                recoveryInfo.ProfileOnlyMarkerFilePath = BuildProfileOnlyMarkerPath(profilePath, transactionId)
                recoveryInfo.ProfileOnly = File.Exists(recoveryInfo.ProfileOnlyMarkerFilePath)
                recoveryInfo.Required = True

                ' Commit creates the cleanup file only after the profile switch is verified, so it
                ' means the new state is active. A rename or recover file next to it would mean
                ' both the old and the new state exist, which is rejected. Without a cleanup file,
                ' any remaining artifact, even a lone candidate, leads to Rollback mode.
                If Not String.IsNullOrWhiteSpace(recoveryInfo.ProfileCleanupFilePath) Then
                    If Not String.IsNullOrWhiteSpace(recoveryInfo.ProfileRenameFilePath) OrElse
                       Not String.IsNullOrWhiteSpace(recoveryInfo.ProfileRecoverFilePath) Then
                        failureReason = "Widersprüchliche Passwortwechsel-Artefakte wurden gefunden."
                        Return False
                    End If
                    recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.CleanupOnly
                Else
                    recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.Rollback
                End If

                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' In Rollback mode, puts the old profile file back on the active name before login, so the
        ''' user logs in with the old password. Infos that are not required or are CleanupOnly need
        ''' no file work and return True. The recover path is recomputed every time and stored back
        ''' into recoveryInfo for the later cleanup.
        ''' </summary>
        Public Shared Function PrepareProfileRecoveryBeforeLogin(recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                                 ByRef failureReason As String) As Boolean
            ' The critical-operation scope covers the whole method, including every early Return.
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            failureReason = Nothing
            If recoveryInfo Is Nothing OrElse Not recoveryInfo.Required Then Return True
            If recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.CleanupOnly Then Return True

            Try
                Dim profilePath As String = recoveryInfo.ProfilePath
                Dim renameSource As String = recoveryInfo.ProfileRenameFilePath
                Dim recoverTarget As String = BuildTransactionArtifactPath(profilePath, recoveryInfo.TransactionId, "recover", "profile")
                recoveryInfo.ProfileRecoverFilePath = recoverTarget

                ' Case 1: a rename file still exists. It must load as an envelope before anything
                ' is moved, so an unreadable backup never displaces the current file.
                If Not String.IsNullOrWhiteSpace(renameSource) AndAlso File.Exists(renameSource) Then
                    If ProfileFileService.LoadEnvelope(renameSource) Is Nothing Then
                        failureReason = "Das alte Profil für die Wiederherstellung konnte nicht gelesen werden."
                        Return False
                    End If

                    ' The current active file, possibly the new candidate already moved in, is
                    ' parked as the recover artifact. If an earlier attempt already left a recover
                    ' file, the active file is deleted instead: the earlier copy is kept, and Move
                    ' does not fail on an existing target.
                    If File.Exists(profilePath) Then
                        If File.Exists(recoverTarget) Then
                            File.Delete(profilePath)
                        Else
                            File.Move(profilePath, recoverTarget)
                        End If
                    End If

                    ' Guarded so that a repeated call after a partial run does not try to move
                    ' onto an existing file.
                    If Not File.Exists(profilePath) Then
                        File.Move(renameSource, profilePath)
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(recoveryInfo.ProfileRecoverFilePath) AndAlso File.Exists(recoveryInfo.ProfileRecoverFilePath) Then
                    If Not File.Exists(profilePath) Then
                        failureReason = "Das alte Profil fehlt; die Wiederherstellung kann nicht fortgesetzt werden."
                        Return False
                    End If
                ElseIf Not File.Exists(profilePath) Then
                    failureReason = "Das ursprüngliche Profil wurde nicht gefunden."
                    Return False
                End If

                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            End Try
            End Using
        End Function

        ''' <summary>
        ''' After login, scans the folders of all inventory vaults for vault transaction artifacts
        ''' and reports whether a rollback is needed. It needs an active session because the
        ''' inventory is read from the decrypted profile. Detection on the vault side always reports
        ''' Rollback mode and fills no profile artifact paths. Zero ids give Required False, and
        ''' more than one id is a failure.
        ''' </summary>
        Public Shared Function TryDetectVaultRecoveryAfterLogin(ByRef recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                                ByRef failureReason As String) As Boolean
            recoveryInfo = Nothing
            failureReason = Nothing

            If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
                failureReason = "Für die Vault-Wiederherstellung ist eine aktive Profilsitzung erforderlich."
                Return False
            End If

            Try
                Dim inventoryFailure As String = Nothing
                Dim inventory = BuildInventory(inventoryFailure)
                If inventory Is Nothing Then
                    failureReason = If(String.IsNullOrWhiteSpace(inventoryFailure), "Vault-Zuordnungen konnten nicht gelesen werden.", inventoryFailure)
                    Return False
                End If

                Dim transactionIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each item In inventory.Vaults
                    If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.LocalFilePath) Then Continue For

                    ' A vault path without a folder is resolved against the current directory, as
                    ' BuildLocalCandidatePath does.
                    Dim directoryPath As String = Path.GetDirectoryName(item.LocalFilePath)
                    If String.IsNullOrWhiteSpace(directoryPath) Then directoryPath = Environment.CurrentDirectory
                    If Not Directory.Exists(directoryPath) Then Continue For

                    Dim originalName As String = Path.GetFileName(item.LocalFilePath)
                    Dim extension As String = Path.GetExtension(originalName)
                    Dim baseName As String = Path.GetFileNameWithoutExtension(originalName)
                    ' The 'base.*ext' pattern only narrows the listing. The exact prefix and
                    ' suffix check and the GUID parse happen in
                    ' TryExtractVaultArtifactTransactionId.
                    For Each candidatePath In Directory.GetFiles(directoryPath, baseName & ".*" & extension, SearchOption.TopDirectoryOnly)
                        Dim transactionId As String = Nothing
                        If TryExtractVaultArtifactTransactionId(Path.GetFileName(candidatePath), baseName, extension, transactionId) Then
                            transactionIds.Add(transactionId)
                        End If
                    Next
                Next

                If transactionIds.Count = 0 Then
                    recoveryInfo = New ProfilePasswordChangeRecoveryInfo() With {
                        .Required = False,
                        .Mode = ProfilePasswordChangeRecoveryMode.None,
                        .ProfilePath = SessionManager.CurrentProfilePath
                    }
                    Return True
                End If

                If transactionIds.Count <> 1 Then
                    failureReason = "Mehrere Passwortwechsel-Transaktionen wurden bei den Vaults dieses Profils gefunden. Die automatische Wiederherstellung wurde aus Sicherheitsgründen nicht gestartet."
                    Return False
                End If

                recoveryInfo = New ProfilePasswordChangeRecoveryInfo() With {
                    .Required = True,
                    .Mode = ProfilePasswordChangeRecoveryMode.Rollback,
                    .TransactionId = transactionIds.First(),
                    .ProfilePath = SessionManager.CurrentProfilePath
                }
                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Recognises only the vault artifact shapes a rollback has to handle, and takes the id out
        ''' of the middle of the name. Example: with base 'Vault' and extension '.hpv',
        ''' 'Vault.rename.&lt;id&gt;.local.tmp.hpv' matches prefix 'Vault.rename.' and suffix
        ''' '.local.tmp.hpv', and the remaining text must parse as a GUID in format 'N'.
        ''' Cleanup-state names and online rename names are not in the list.
        ''' </summary>
        Private Shared Function TryExtractVaultArtifactTransactionId(fileName As String,
                                                                     expectedBaseName As String,
                                                                     extension As String,
                                                                     ByRef transactionId As String) As Boolean
            transactionId = Nothing
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(expectedBaseName) OrElse String.IsNullOrWhiteSpace(extension) Then Return False

            Dim avPrefixes As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)(expectedBaseName & ".passwordchange.", ".local.tmp" & extension),
                New KeyValuePair(Of String, String)(expectedBaseName & ".passwordchange.", ".online-staging.tmp" & extension),
                New KeyValuePair(Of String, String)(expectedBaseName & ".rename.", ".local.tmp" & extension),
                New KeyValuePair(Of String, String)(expectedBaseName & ".recover.", ".local.tmp" & extension)
            }

            For Each pair In avPrefixes
                Dim prefix As String = pair.Key
                Dim suffix As String = pair.Value
                If fileName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso
                   fileName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                    ' The length left for the id after both ends are removed. Zero or less means
                    ' the prefix and suffix touch or overlap, so this pair is skipped.
                    Dim idLength As Integer = fileName.Length - prefix.Length - suffix.Length
                    If idLength <= 0 Then Continue For
                    Dim candidateId As String = fileName.Substring(prefix.Length, idLength)
                    Dim parsedGuid As Guid
                    If Guid.TryParseExact(candidateId, "N", parsedGuid) Then
                        transactionId = candidateId
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Finishes a recovery after the user has logged in with the restored credentials. A
        ''' profile-only change only needs its artifacts deleted. Otherwise the session password
        ''' opens the vaults. In CleanupOnly mode, every relevant vault is verified with that
        ''' password before artifacts are removed. In Rollback mode, every relevant vault is first
        ''' restored to its old state, locally and online. cleanupPending is True when some artifact
        ''' could not be removed, which still counts as success.
        ''' </summary>
        Public Shared Function CompleteLoginRecovery(recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                     ByRef cleanupPending As Boolean,
                                                     ByRef failureReason As String) As Boolean
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            cleanupPending = False
            failureReason = Nothing
            If recoveryInfo Is Nothing OrElse Not recoveryInfo.Required Then Return True
            ' Recovery must run under the same profile the info was detected for. Otherwise the
            ' session password would not belong to these vaults.
            If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, recoveryInfo.ProfilePath, StringComparison.OrdinalIgnoreCase) Then
                failureReason = "Die Wiederherstellung kann nur mit dem betroffenen angemeldeten Profil abgeschlossen werden."
                Return False
            End If

            ' Profile-only transactions never touched vault files, so no vault is opened.
            If recoveryInfo.ProfileOnly Then
                cleanupPending = Not CleanupProfileOnlyRecoveryArtifacts(recoveryInfo)
                Return True
            End If

            Dim oldPasswordBytes As Byte() = Nothing
            Dim storage As StorageSettings = Nothing
            Try
                oldPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
                If oldPasswordBytes Is Nothing OrElse oldPasswordBytes.Length = 0 Then
                    failureReason = "Das Passwort der aktiven Sitzung fehlt."
                    Return False
                End If

                Dim inventoryFailure As String = Nothing
                Dim inventory = BuildInventory(inventoryFailure)
                If inventory Is Nothing Then
                    failureReason = If(String.IsNullOrWhiteSpace(inventoryFailure), "Vault-Zuordnungen konnten nicht gelesen werden.", inventoryFailure)
                    Return False
                End If

                ' Storage settings are loaded only when some linked vault uses online storage.
                ' Otherwise storage stays Nothing and the online steps are skipped.
                If inventory.Vaults.Any(Function(v) v IsNot Nothing AndAlso v.IsLinked AndAlso v.OnlineRequired) Then
                    Dim storageFailure As String = Nothing
                    storage = LoadStorageSnapshot(recoveryInfo.ProfilePath, storageFailure)
                    If storage Is Nothing Then
                        failureReason = If(String.IsNullOrWhiteSpace(storageFailure), "Online-Speichereinstellungen konnten nicht gelesen werden.", storageFailure)
                        Return False
                    End If
                End If

                ' In CleanupOnly mode the session password is the new one, because the commit
                ' finished. Vaults are verified with it before any backup is deleted, and one
                ' failing vault keeps all artifacts.
                If recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.CleanupOnly Then
                    If Not VerifyCommittedVaultsForCleanup(inventory, storage, oldPasswordBytes, recoveryInfo.TransactionId, failureReason) Then Return False
                    cleanupPending = Not CleanupTransactionArtifacts(inventory, storage, recoveryInfo, True)
                    Return True
                End If

                ' Rollback stops at the first vault that cannot be restored. Vaults restored
                ' before it stay restored, and the artifacts remain for another attempt.
                For Each item In inventory.Vaults
                    If item Is Nothing OrElse Not IsVaultRelevantForRecovery(item, recoveryInfo.TransactionId) Then Continue For
                    If Not RecoverLocalVaultToOld(item, recoveryInfo.TransactionId, oldPasswordBytes, failureReason) Then Return False
                    If item.OnlineRequired Then
                        If Not RecoverOnlineVaultToOld(item, storage, recoveryInfo.TransactionId, oldPasswordBytes, failureReason) Then Return False
                    End If
                Next

                ' The True argument also deletes the local recover files, which hold the discarded
                ' new states.
                cleanupPending = Not CleanupTransactionArtifacts(inventory, storage, recoveryInfo, True)
                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            Finally
                ' The Finally also runs on the early Returns, so the copied session password is
                ' zeroed on every path.
                SecureZeroSafe(oldPasswordBytes)
            End Try
            End Using
        End Function

        ''' <summary>
        ''' Linked or online vaults always count. An unlinked vault counts only when its local
        ''' candidate, rename or recover file for this transaction exists, so leftovers next to a
        ''' vault that is no longer linked are still handled.
        ''' </summary>
        Private Shared Function IsVaultRelevantForRecovery(item As ProfilePasswordChangeVaultInventoryItem,
                                                          transactionId As String) As Boolean
            If item Is Nothing Then Return False
            If item.IsLinked OrElse item.OnlineRequired Then Return True
            If String.IsNullOrWhiteSpace(item.LocalFilePath) OrElse String.IsNullOrWhiteSpace(transactionId) Then Return False
            Dim candidatePath = BuildLocalCandidatePath(item.LocalFilePath, transactionId, "local")
            Dim renamePath = BuildTransactionArtifactPath(item.LocalFilePath, transactionId, "rename", "local")
            Dim recoverPath = BuildTransactionArtifactPath(item.LocalFilePath, transactionId, "recover", "local")
            Return File.Exists(candidatePath) OrElse File.Exists(renamePath) OrElse File.Exists(recoverPath)
        End Function

        ''' <summary>
        ''' Deletes all profile artifacts. The marker is removed last, and only when every other
        ''' file is gone. After a failed delete the marker therefore stays, and the next detection
        ''' still sees the transaction as profile-only.
        ''' </summary>
        Private Shared Function CleanupProfileOnlyRecoveryArtifacts(recoveryInfo As ProfilePasswordChangeRecoveryInfo) As Boolean
            If recoveryInfo Is Nothing Then Return True

            Dim fullyRemoved As Boolean = True
            ' The delete call comes first in each AndAlso, so every file is attempted even after
            ' an earlier failure.
            fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileRenameFilePath) AndAlso fullyRemoved
            fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileRecoverFilePath) AndAlso fullyRemoved
            fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileCandidateFilePath) AndAlso fullyRemoved
            fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileCleanupFilePath) AndAlso fullyRemoved

            If fullyRemoved Then
                TryDeleteRecoveryFile(recoveryInfo.ProfileOnlyMarkerFilePath)
            End If

            Return fullyRemoved
        End Function

        ''' <summary>
        ''' Brings one local vault back to the state that opens with the old password. A rename file
        ''' is first validated with the old password and the expected VaultId. It is then moved in,
        ''' unless the active file already opens as old. An active file that is not old is parked as
        ''' the recover file, or deleted when a recover file already exists. The final check
        ''' validates the active file on every path, so a repeated call only re-validates.
        ''' </summary>
        Private Shared Function RecoverLocalVaultToOld(item As ProfilePasswordChangeVaultInventoryItem,
                                                       transactionId As String,
                                                       oldPasswordBytes As Byte(),
                                                       ByRef failureReason As String) As Boolean
            failureReason = Nothing
            Try
                Dim localPath As String = item.LocalFilePath
                Dim candidatePath As String = BuildLocalCandidatePath(localPath, transactionId, "local")
                Dim renamePath As String = BuildTransactionArtifactPath(localPath, transactionId, "rename", "local")
                Dim recoverPath As String = BuildTransactionArtifactPath(localPath, transactionId, "recover", "local")

                If File.Exists(renamePath) Then
                    Dim renameVaultId As String = String.Empty
                    Dim renameFailure As String = Nothing
                    If Not ValidateLocalVault(item.Kind, renamePath, oldPasswordBytes, renameVaultId, renameFailure) OrElse
                       Not VaultIdMatchesExpected(item.VaultId, renameVaultId) Then
                        failureReason = item.DisplayName & ": alte Rename-Vault ist ungültig. " & renameFailure
                        Return False
                    End If
                    ' currentIsOld covers an earlier rollback that already restored the old
                    ' content but was interrupted before its rename file was deleted.
                    Dim currentIsOld As Boolean = False
                    If File.Exists(localPath) Then
                        Dim currentVaultId As String = String.Empty
                        Dim currentFailure As String = Nothing
                        currentIsOld = ValidateLocalVault(item.Kind, localPath, oldPasswordBytes, currentVaultId, currentFailure) AndAlso
                                       VaultIdMatchesExpected(item.VaultId, currentVaultId)
                        If Not currentIsOld Then
                            If File.Exists(recoverPath) Then
                                File.Delete(localPath)
                            Else
                                File.Move(localPath, recoverPath)
                            End If
                        End If
                    End If
                    ' Moves only when the active name is free. When the current file is already
                    ' old, the rename file is left for cleanup.
                    If Not currentIsOld AndAlso Not File.Exists(localPath) Then File.Move(renamePath, localPath)
                End If

                If Not File.Exists(localPath) Then
                    failureReason = item.DisplayName & ": ursprüngliche lokale Vault fehlt."
                    Return False
                End If

                Dim finalVaultId As String = String.Empty
                Dim finalFailure As String = Nothing
                If Not ValidateLocalVault(item.Kind, localPath, oldPasswordBytes, finalVaultId, finalFailure) OrElse
                   Not VaultIdMatchesExpected(item.VaultId, finalVaultId) Then
                    failureReason = item.DisplayName & ": lokale Vault konnte nicht auf den alten Stand zurückgesetzt werden. " & finalFailure
                    Return False
                End If

                Return True
            Catch ex As Exception
                failureReason = item.DisplayName & ": " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Restores the active online vault to its old state. If the current remote file already
        ''' opens with the old password and the expected VaultId, nothing is uploaded. Otherwise the
        ''' online rename backup is downloaded, validated with the old password, uploaded over the
        ''' active name and read back to confirm. A missing backup while the active file is not old
        ''' is a hard failure.
        ''' </summary>
        Private Shared Function RecoverOnlineVaultToOld(item As ProfilePasswordChangeVaultInventoryItem,
                                                         storage As StorageSettings,
                                                         transactionId As String,
                                                         oldPasswordBytes As Byte(),
                                                         ByRef failureReason As String) As Boolean
            failureReason = Nothing
            Dim renameBytes As Byte() = Nothing
            Dim activeBytes As Byte() = Nothing
            Try
                Dim currentDisplayPath As String = Nothing
                activeBytes = DownloadOnlineVaultBytes(storage, item.OnlineFileName, currentDisplayPath)
                Dim currentVaultId As String = String.Empty
                Dim currentFailure As String = Nothing
                If ValidateVaultBytes(item.Kind, activeBytes, oldPasswordBytes, currentVaultId, currentFailure) AndAlso
                   VaultIdMatchesExpected(item.VaultId, currentVaultId) Then
                    Return True
                End If
                ' Zeroed and cleared now, because activeBytes is reassigned below and the first
                ' buffer would otherwise never be zeroed.
                SecureZeroSafe(activeBytes)
                activeBytes = Nothing

                Dim renameFileName As String = BuildTransactionArtifactFileName(item.OnlineFileName, transactionId, "rename", "online")
                Try
                    Dim renameRemoteDisplayPath As String = Nothing
                    renameBytes = DownloadOnlineVaultBytes(storage, renameFileName, renameRemoteDisplayPath)
                Catch ex As FileNotFoundException
                    failureReason = item.DisplayName & ": Online-Vault ist nicht mehr ALT und die erforderliche Rename-Sicherung fehlt."
                    Return False
                End Try
                Dim renameVaultId As String = String.Empty
                Dim renameFailure As String = Nothing
                If Not ValidateVaultBytes(item.Kind, renameBytes, oldPasswordBytes, renameVaultId, renameFailure) OrElse
                   Not VaultIdMatchesExpected(item.VaultId, renameVaultId) Then
                    failureReason = item.DisplayName & ": alte Online-Rename-Vault ist ungültig. " & renameFailure
                    Return False
                End If

                Dim remoteDisplayPath As String = Nothing
                UploadOnlineCandidate(storage, item.OnlineFileName, renameBytes, remoteDisplayPath)
                activeBytes = DownloadOnlineVaultBytes(storage, item.OnlineFileName, currentDisplayPath)
                currentVaultId = String.Empty
                currentFailure = Nothing
                If Not ValidateVaultBytes(item.Kind, activeBytes, oldPasswordBytes, currentVaultId, currentFailure) OrElse
                   Not VaultIdMatchesExpected(item.VaultId, currentVaultId) Then
                    failureReason = item.DisplayName & ": Online-Vault konnte nicht auf den alten Stand zurückgesetzt werden. " & currentFailure
                    Return False
                End If
                Return True
            Catch ex As Exception
                failureReason = item.DisplayName & " (online): " & ex.Message
                Return False
            Finally
                SecureZeroSafe(renameBytes)
                SecureZeroSafe(activeBytes)
            End Try
        End Function

        ''' <summary>
        ''' Confirms that every relevant vault already opens with the current session password and
        ''' has the expected VaultId, locally and online where required. This runs before
        ''' CleanupOnly deletes the backups, which would be the only way back.
        ''' </summary>
        Private Shared Function VerifyCommittedVaultsForCleanup(inventory As ProfilePasswordChangeInventory,
                                                                storage As StorageSettings,
                                                                passwordBytes As Byte(),
                                                                transactionId As String,
                                                                ByRef failureReason As String) As Boolean
            failureReason = Nothing
            For Each item In inventory.Vaults
                If item Is Nothing OrElse Not IsVaultRelevantForRecovery(item, transactionId) Then Continue For
                Dim localVaultId As String = String.Empty
                Dim localFailure As String = Nothing
                If Not ValidateLocalVault(item.Kind, item.LocalFilePath, passwordBytes, localVaultId, localFailure) OrElse
                   Not VaultIdMatchesExpected(item.VaultId, localVaultId) Then
                    failureReason = item.DisplayName & ": aktiver lokaler Stand ist nach abgeschlossenem Passwortwechsel ungültig. " & localFailure
                    Return False
                End If
                If item.OnlineRequired Then
                    Dim onlineBytes As Byte() = Nothing
                    Try
                        Dim displayPath As String = Nothing
                        onlineBytes = DownloadOnlineVaultBytes(storage, item.OnlineFileName, displayPath)
                        Dim onlineVaultId As String = String.Empty
                        Dim onlineFailure As String = Nothing
                        If Not ValidateVaultBytes(item.Kind, onlineBytes, passwordBytes, onlineVaultId, onlineFailure) OrElse
                           Not VaultIdMatchesExpected(item.VaultId, onlineVaultId) Then
                            failureReason = item.DisplayName & ": aktiver Online-Stand ist nach abgeschlossenem Passwortwechsel ungültig. " & onlineFailure
                            Return False
                        End If
                    Finally
                        SecureZeroSafe(onlineBytes)
                    End Try
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Deletes, for each vault: local candidates, rename files, recover files when asked,
        ''' staging files, and, when storage is present, online candidate and rename files. Profile
        ''' artifacts are deleted only after every vault artifact is gone. The profile cleanup or
        ''' rename file therefore survives any partial failure, and the next login detects the
        ''' transaction again.
        ''' </summary>
        Private Shared Function CleanupTransactionArtifacts(inventory As ProfilePasswordChangeInventory,
                                                            storage As StorageSettings,
                                                            recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                            includeRecoverArtifacts As Boolean) As Boolean
            Dim fullyRemoved As Boolean = True
            For Each item In inventory.Vaults
                If item Is Nothing OrElse Not IsVaultRelevantForRecovery(item, recoveryInfo.TransactionId) Then Continue For
                Dim localCandidate As String = BuildLocalCandidatePath(item.LocalFilePath, recoveryInfo.TransactionId, "local")
                Dim localRename As String = BuildTransactionArtifactPath(item.LocalFilePath, recoveryInfo.TransactionId, "rename", "local")
                Dim localRecover As String = BuildTransactionArtifactPath(item.LocalFilePath, recoveryInfo.TransactionId, "recover", "local")
                fullyRemoved = TryDeleteRecoveryFile(localCandidate) AndAlso fullyRemoved
                fullyRemoved = TryDeleteRecoveryFile(localRename) AndAlso fullyRemoved
                If includeRecoverArtifacts Then fullyRemoved = TryDeleteRecoveryFile(localRecover) AndAlso fullyRemoved
                If item.OnlineRequired Then
                    ' The staging path is built from the same inputs as in Prepare, so it names
                    ' the same file. BuildEncryptedStagingPath also creates the folder when it is
                    ' missing.
                    fullyRemoved = TryDeleteRecoveryFile(BuildEncryptedStagingPath(item.LocalFilePath, item.OnlineFileName, recoveryInfo.TransactionId)) AndAlso fullyRemoved
                    If storage IsNot Nothing Then
                        Dim onlineCandidate As String = BuildCandidateFileName(item.OnlineFileName, recoveryInfo.TransactionId, "online")
                        Dim onlineRename As String = BuildTransactionArtifactFileName(item.OnlineFileName, recoveryInfo.TransactionId, "rename", "online")
                        fullyRemoved = TryDeleteRecoveryOnline(storage, onlineCandidate) AndAlso fullyRemoved
                        fullyRemoved = TryDeleteRecoveryOnline(storage, onlineRename) AndAlso fullyRemoved
                    End If
                End If
            Next
            If fullyRemoved Then
                fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileRenameFilePath) AndAlso fullyRemoved
                fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileRecoverFilePath) AndAlso fullyRemoved
                fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileCandidateFilePath) AndAlso fullyRemoved
                fullyRemoved = TryDeleteRecoveryFile(recoveryInfo.ProfileCleanupFilePath) AndAlso fullyRemoved
            End If
            Return fullyRemoved
        End Function

        ''' <summary>
        ''' Discards the reason, because callers only need the Boolean.
        ''' </summary>
        Private Shared Function TryDeleteRecoveryFile(filePath As String) As Boolean
            Dim reason As String = Nothing
            Return TryDeleteFileWithRetry(filePath, reason)
        End Function

        ''' <summary>
        ''' A missing storage or name counts as nothing to delete, and any exception becomes False.
        ''' </summary>
        Private Shared Function TryDeleteRecoveryOnline(storage As StorageSettings, fileName As String) As Boolean
            If storage Is Nothing OrElse String.IsNullOrWhiteSpace(fileName) Then Return True
            Try
                DeleteOnlineCandidate(storage, fileName)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns (id, path) pairs for files named
        ''' '&lt;profileBase&gt;.&lt;stateName&gt;.&lt;id&gt;.profile.tmp&lt;ext&gt;' in the
        ''' profile's folder. Example: for 'C:\P\Work.hpf' and 'rename' it accepts
        ''' 'Work.rename.&lt;id&gt;.profile.tmp.hpf'. The id must parse as a GUID in 'N' format, so
        ''' names with any other middle part are ignored. A missing folder yields an empty list.
        ''' </summary>
        Private Shared Function FindProfileArtifacts(profilePath As String, stateName As String) As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))()
            Dim directoryPath As String = Path.GetDirectoryName(profilePath)
            If String.IsNullOrWhiteSpace(directoryPath) Then directoryPath = Environment.CurrentDirectory
            If Not Directory.Exists(directoryPath) Then Return result

            Dim profileName As String = Path.GetFileName(profilePath)
            Dim extension As String = Path.GetExtension(profileName)
            Dim prefix As String = Path.GetFileNameWithoutExtension(profileName) & "." & stateName & "."
            Dim suffix As String = ".profile.tmp" & extension

            ' Lists by extension only; the prefix and suffix checks below are case-insensitive.
            For Each candidatePath In Directory.GetFiles(directoryPath, "*" & extension, SearchOption.TopDirectoryOnly)
                Dim fileName As String = Path.GetFileName(candidatePath)
                If Not fileName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) OrElse
                   Not fileName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim transactionLength As Integer = fileName.Length - prefix.Length - suffix.Length
                If transactionLength <= 0 Then Continue For
                Dim transactionId As String = fileName.Substring(prefix.Length, transactionLength)
                Dim parsedGuid As Guid
                If Guid.TryParseExact(transactionId, "N", parsedGuid) Then
                    result.Add(New KeyValuePair(Of String, String)(transactionId, candidatePath))
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the first path with the given id, or an empty string (never Nothing). Callers
        ''' test the result with IsNullOrWhiteSpace.
        ''' </summary>
        Private Shared Function GetArtifactPath(artifacts As List(Of KeyValuePair(Of String, String)), transactionId As String) As String
            If artifacts Is Nothing Then Return String.Empty
            For Each item In artifacts
                If String.Equals(item.Key, transactionId, StringComparison.OrdinalIgnoreCase) Then Return item.Value
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Maps an artifact file back to its profile: it finds a '.&lt;state&gt;.' marker by its
        ''' last occurrence and checks that a GUID sits between the marker and the
        ''' '.profile.tmp&lt;ext&gt;' suffix. Example: 'Work.cleanup.&lt;id&gt;.profile.tmp.hpf'
        ''' gives '&lt;same folder&gt;\Work.hpf'. Any file that does not match returns an empty
        ''' string.
        ''' </summary>
        Private Shared Function TryGetLogicalProfilePathFromArtifact(filePath As String) As String
            If String.IsNullOrWhiteSpace(filePath) Then Return String.Empty

            Dim fileName As String = Path.GetFileName(filePath)
            Dim extension As String = Path.GetExtension(fileName)
            Dim suffix As String = ".profile.tmp" & extension
            If Not fileName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then Return String.Empty

            Dim middleFragments As String() = {"passwordchange", "rename", "recover", "cleanup"}
            For Each fragment In middleFragments
                Dim marker As String = "." & fragment & "."
                Dim markerIndex As Integer = fileName.LastIndexOf(marker, StringComparison.OrdinalIgnoreCase)
                ' A marker at index 0 would leave an empty base name, so it is skipped just like a
                ' marker that was not found (-1).
                If markerIndex <= 0 Then Continue For

                Dim idStart As Integer = markerIndex + marker.Length
                Dim idLength As Integer = fileName.Length - idStart - suffix.Length
                If idLength <= 0 Then Continue For

                Dim transactionId As String = fileName.Substring(idStart, idLength)
                Dim parsedGuid As Guid
                If Not Guid.TryParseExact(transactionId, "N", parsedGuid) Then Continue For

                Dim baseName As String = fileName.Substring(0, markerIndex)
                Return Path.Combine(Path.GetDirectoryName(filePath), baseName & extension)
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Reads the active profile with the session root secret and builds three inventory items:
        ''' password manager, notes and URL vaults. Each item carries a local path, an online flag
        ''' and file names. Returns Nothing with a reason when there is no session or no file, when
        ''' the root secret is missing, or when the payload cannot be read. The root secret copy is
        ''' zeroed in the Finally.
        ''' </summary>
        Public Shared Function BuildInventory(ByRef failureReason As String) As ProfilePasswordChangeInventory
            failureReason = Nothing

            If Not SessionManager.IsLoggedIn Then
                failureReason = "Kein aktives Profil angemeldet."
                Return Nothing
            End If

            Dim profilePath As String = If(SessionManager.CurrentProfilePath, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(profilePath) Then
                failureReason = "Pfad des aktiven Profils fehlt."
                Return Nothing
            End If

            If Not File.Exists(profilePath) Then
                failureReason = "Die aktive Profildatei wurde nicht gefunden."
                Return Nothing
            End If

            Dim rootSecret As Byte() = Nothing
            Dim payload As ProfilePayload = Nothing
            Try
                rootSecret = SessionManager.GetRootSecretCopy()
                If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                    failureReason = "Root-Secret der aktiven Sitzung fehlt."
                    Return Nothing
                End If

                If Not ProfileFileService.LoadPayloadWithRootSecret(profilePath, rootSecret, payload, failureReason) Then
                    Return Nothing
                End If

                If payload Is Nothing Then
                    failureReason = "Profil-Payload konnte nicht geladen werden."
                    Return Nothing
                End If

                ' Missing sections fall back to new default objects, so the property reads below
                ' need no null checks.
                Dim storage As StorageSettings = If(payload.Storage, New StorageSettings())
                Dim inventory As New ProfilePasswordChangeInventory() With {
                    .ProfilePath = profilePath,
                    .ProfileId = If(payload.ProfileId, String.Empty).Trim(),
                    .ProfileName = If(payload.ProfileName, String.Empty)
                }

                Dim localStorage As String = If(storage.LocalStoragePath, String.Empty).Trim()
                Dim passwordSettings As PasswordManagerSettingsPayload = If(payload.PasswordManager, New PasswordManagerSettingsPayload())
                Dim passwordPreferences As PasswordManagerPreferencesPayload = If(payload.PasswordManagerPreferences, New PasswordManagerPreferencesPayload())
                Dim notesSettings As NotesSettingsPayload = If(payload.Notes, New NotesSettingsPayload())
                Dim notesPreferences As NotesPreferencesPayload = If(payload.NotesPreferences, New NotesPreferencesPayload())
                Dim urlSettings As UrlSettingsPayload = If(payload.Urls, New UrlSettingsPayload())
                Dim urlPreferences As UrlPreferencesPayload = If(payload.UrlPreferences, New UrlPreferencesPayload())

                ' The password vault uses its own local name first, then its path, then its online
                ' name. The extension is forced to '.hpv'.
                Dim passwordLocalFileName As String = GetPasswordVaultLocalFileName(passwordSettings)
                Dim passwordOnlineFileName As String = GetPasswordVaultOnlineFileName(passwordSettings)

                ' Notes and URL vault names come first from the password vault's file name, then
                ' from their own settings, then from the profile name, and finally from a fixed
                ' base. Example: a password LocalFileName of 'Work.hpv' gives 'Work.hnv' and
                ' 'Work.huv'. With everything blank, the notes name becomes 'NotesVault.hnv'.
                Dim notesLocalFileName As String = DeriveModuleFileName(
                    FirstNonEmpty(passwordSettings.LocalFileName, notesSettings.LocalFileName, notesSettings.LocalFilePath, payload.ProfileName),
                    payload.ProfileName,
                    ".hnv",
                    "NotesVault")

                ' Online names prefer the password vault's online name over its local name, so the
                ' online notes and URL names follow a differently named online password vault.
                Dim notesOnlineFileName As String = DeriveModuleFileName(
                    FirstNonEmpty(passwordSettings.OnlineFileName, passwordSettings.LocalFileName, notesSettings.OnlineFileName, notesSettings.LocalFileName, payload.ProfileName),
                    payload.ProfileName,
                    ".hnv",
                    "NotesVault")

                Dim urlLocalFileName As String = DeriveModuleFileName(
                    FirstNonEmpty(passwordSettings.LocalFileName, urlSettings.LocalFileName, urlSettings.LocalFilePath, payload.ProfileName),
                    payload.ProfileName,
                    ".huv",
                    "UrlVault")

                Dim urlOnlineFileName As String = DeriveModuleFileName(
                    FirstNonEmpty(passwordSettings.OnlineFileName, passwordSettings.LocalFileName, urlSettings.OnlineFileName, urlSettings.LocalFileName, payload.ProfileName),
                    payload.ProfileName,
                    ".huv",
                    "UrlVault")

                ' ResolveLocalVaultPath returns an empty path when the storage folder or the name
                ' is blank. Such an item is linked only through its VaultId or its online flag.
                inventory.Vaults.Add(BuildInventoryItem(
                    ProfilePasswordChangeVaultKind.PasswordManager,
                    "Passwortmanager",
                    passwordSettings.VaultId,
                    ResolveLocalVaultPath(localStorage, passwordLocalFileName),
                    passwordPreferences.UseOnlineStorage,
                    passwordOnlineFileName))

                inventory.Vaults.Add(BuildInventoryItem(
                    ProfilePasswordChangeVaultKind.Notes,
                    "Notizen",
                    notesSettings.VaultId,
                    ResolveLocalVaultPath(localStorage, notesLocalFileName),
                    notesPreferences.UseOnlineStorage,
                    notesOnlineFileName))

                inventory.Vaults.Add(BuildInventoryItem(
                    ProfilePasswordChangeVaultKind.Urls,
                    "URL-Speicher",
                    urlSettings.VaultId,
                    ResolveLocalVaultPath(localStorage, urlLocalFileName),
                    urlPreferences.UseOnlineStorage,
                    urlOnlineFileName))

                Return inventory
            Catch ex As Exception
                failureReason = ex.Message
                Return Nothing
            Finally
                SecureZeroSafe(rootSecret)
            End Try
        End Function

        ''' <summary>
        ''' Checks, without changing anything, that every inventory vault opens with the session
        ''' password and matches its VaultId, locally and, outside profile-only mode, online. Each
        ''' check is logged. In normal mode any vault that is not ready fails the whole preflight.
        ''' In profile-only mode local failures are only reported, and the result still succeeds.
        ''' </summary>
        Public Shared Function RunPreflight(Optional profileOnly As Boolean = False) As ProfilePasswordChangePreflightResult
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            Dim result As New ProfilePasswordChangePreflightResult() With {
                .ProfileOnly = profileOnly
            }

            WriteChangeLog(If(profileOnly, "Vorprüfung | gestartet | Nur Profil", "Vorprüfung | gestartet"))

            Dim inventoryFailure As String = Nothing
            Dim inventory = BuildInventory(inventoryFailure)
            If inventory Is Nothing Then
                result.Success = False
                result.Message = If(String.IsNullOrWhiteSpace(inventoryFailure), "Passwortwechsel-Vorprüfung konnte nicht vorbereitet werden.", inventoryFailure)
                Return result
            End If

            result.Inventory = inventory
            Dim profilePath As String = inventory.ProfilePath
            Dim masterPasswordBytes As Byte() = Nothing

            Dim storage As StorageSettings = Nothing

            Try
                ' Profile-only mode never touches online storage, so storage stays Nothing and
                ' RunVaultPreflight skips the online checks.
                If Not profileOnly Then
                    Dim storageFailure As String = Nothing
                    storage = LoadStorageSnapshot(profilePath, storageFailure)
                    If storage Is Nothing Then
                        result.Success = False
                        result.Message = If(String.IsNullOrWhiteSpace(storageFailure), "Online-/Speichereinstellungen konnten nicht geladen werden.", storageFailure)
                        Return result
                    End If
                End If

                masterPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
                If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                    result.Success = False
                    result.Message = "Standard-/Masterpasswort der aktiven Sitzung fehlt."
                    Return result
                End If

                For Each item In inventory.Vaults
                    Dim vaultResult = RunVaultPreflight(item, storage, masterPasswordBytes, profileOnly)
                    result.VaultResults.Add(vaultResult)
                    WriteChangeLog($"{item.DisplayName} | Lokal geprüft | {If(vaultResult.LocalState = ProfilePasswordChangeCheckState.Ready, "OK", If(vaultResult.LocalState = ProfilePasswordChangeCheckState.NotRequired, "nicht erforderlich", "FEHLER"))}")
                    If profileOnly Then
                        WriteChangeLog($"{item.DisplayName} | Online | im Nur-Profil-Modus nicht geprüft")
                    ElseIf item.OnlineRequired Then
                        WriteChangeLog($"{item.DisplayName} | Online geprüft | {If(vaultResult.OnlineState = ProfilePasswordChangeCheckState.Ready, "OK", "FEHLER")}")
                    Else
                        WriteChangeLog($"{item.DisplayName} | Online | nicht aktiviert")
                    End If
                Next

                ' The checks can include network downloads, so the session profile is checked
                ' again afterwards. Results gathered for a profile that is no longer active are
                ' discarded.
                If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
                    result.Success = False
                    result.Message = "Das aktive Profil hat sich während der Vorprüfung geändert. Bitte die Vorprüfung erneut starten."
                    Return result
                End If

                result.Success = True

                If profileOnly Then
                    Dim hasLocalVaultError As Boolean = result.VaultResults.Any(Function(v) v IsNot Nothing AndAlso v.IsLinked AndAlso v.LocalState = ProfilePasswordChangeCheckState.Failed)
                    result.Message = If(hasLocalVaultError,
                        "Mindestens ein lokaler Tresor konnte nicht geprüft werden. Die Ausnahme ist aktiviert: Es wird ausschließlich das Profil geändert; lokale und Online-Tresore bleiben unverändert.",
                        "Die lokalen Tresore wurden geprüft. Der Nur-Profil-Modus ist aktiviert; lokale und Online-Tresore bleiben unverändert.")
                    WriteChangeLog(If(hasLocalVaultError, "Vorprüfung | abgeschlossen | Nur Profil | lokale Tresorfehler werden bewusst übergangen", "Vorprüfung | abgeschlossen | Nur Profil | bereit"))
                Else
                    ' IsReady is defined on the result type. Any vault that is not ready blocks
                    ' the change.
                    For Each vaultResult In result.VaultResults
                        If Not vaultResult.IsReady Then
                            result.Success = False
                            Exit For
                        End If
                    Next
                    result.Message = If(result.Success,
                        "Alle eingebundenen Vaults sind für den Passwortwechsel erreichbar und mit dem aktuellen Passwort lesbar.",
                        "Mindestens eine eingebundene Vault ist nicht vollständig für den Passwortwechsel verfügbar.")
                    WriteChangeLog(If(result.Success, "Vorprüfung | abgeschlossen | bereit", "Vorprüfung | blockiert"))
                End If

                Return result
            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message
                Return result
            Finally
                SecureZeroSafe(masterPasswordBytes)
            End Try
            End Using
        End Function

        ''' <summary>
        ''' Fills the local and online states for one vault. Unlinked vaults are NotRequired on both
        ''' sides. The local check opens the file with the master password and compares the VaultId.
        ''' The online check validates the connection settings, then downloads and decrypts the file
        ''' and compares its VaultId. A missing remote file and every other exception become Failed
        ''' states instead of propagating.
        ''' </summary>
        Private Shared Function RunVaultPreflight(item As ProfilePasswordChangeVaultInventoryItem,
                                                  storage As StorageSettings,
                                                  masterPasswordBytes As Byte(),
                                                  Optional profileOnly As Boolean = False) As ProfilePasswordChangeVaultPreflightResult
            Dim result As New ProfilePasswordChangeVaultPreflightResult() With {
                .Kind = item.Kind,
                .DisplayName = item.DisplayName,
                .IsLinked = item.IsLinked,
                .OnlineRequired = item.OnlineRequired
            }

            If Not item.IsLinked Then
                result.LocalState = ProfilePasswordChangeCheckState.NotRequired
                result.LocalMessage = "Nicht eingebunden."
                result.OnlineState = ProfilePasswordChangeCheckState.NotRequired
                result.OnlineMessage = "Nicht erforderlich."
                Return result
            End If

            Dim localFailure As String = Nothing
            Dim localVaultId As String = String.Empty
            If ValidateLocalVault(item.Kind, item.LocalFilePath, masterPasswordBytes, localVaultId, localFailure) Then
                If Not VaultIdMatchesExpected(item.VaultId, localVaultId) Then
                    result.LocalState = ProfilePasswordChangeCheckState.Failed
                    result.LocalMessage = "VaultId stimmt nicht mit der Profilzuordnung überein. Profil: " & DisplayVaultId(item.VaultId) & " / Datei: " & DisplayVaultId(localVaultId)
                Else
                    result.LocalState = ProfilePasswordChangeCheckState.Ready
                    result.LocalMessage = "Lokale Vault ist erreichbar und vollständig lesbar."
                End If
            Else
                result.LocalState = ProfilePasswordChangeCheckState.Failed
                result.LocalMessage = If(String.IsNullOrWhiteSpace(localFailure), "Lokale Vault konnte nicht geprüft werden.", localFailure)
            End If
            result.LocalVaultId = localVaultId

            If profileOnly Then
                result.OnlineState = ProfilePasswordChangeCheckState.NotRequired
                result.OnlineMessage = "Nur-Profil-Modus: Online-Tresor wird nicht geprüft und nicht verändert."
                Return result
            End If

            If Not item.OnlineRequired Then
                result.OnlineState = ProfilePasswordChangeCheckState.NotRequired
                result.OnlineMessage = "Online-Speicher ist für dieses Modul deaktiviert."
                Return result
            End If

            Dim onlineBytes As Byte() = Nothing
            Dim remoteDisplayPath As String = String.Empty

            Try
                Dim storageFailure As String = Nothing
                If Not ValidateOnlineStorageConfiguration(storage, item.OnlineFileName, storageFailure) Then
                    result.OnlineState = ProfilePasswordChangeCheckState.Failed
                    result.OnlineMessage = storageFailure
                    Return result
                End If

                onlineBytes = DownloadOnlineVaultBytes(storage, item.OnlineFileName, remoteDisplayPath)
                result.RemoteDisplayPath = remoteDisplayPath

                Dim onlineFailure As String = Nothing
                Dim onlineVaultId As String = String.Empty
                If Not ValidateVaultBytes(item.Kind, onlineBytes, masterPasswordBytes, onlineVaultId, onlineFailure) Then
                    result.OnlineState = ProfilePasswordChangeCheckState.Failed
                    result.OnlineMessage = If(String.IsNullOrWhiteSpace(onlineFailure), "Online-Vault konnte nicht geprüft werden.", onlineFailure)
                    Return result
                End If
                result.OnlineVaultId = onlineVaultId

                ' The local VaultId is preferred so that the online copy must match the actual
                ' local file. Example: profile id blank, local file id 'X' and online id 'Y' gives
                ' Failed. When both expected ids are blank, VaultIdMatchesExpected accepts any
                ' non-blank online id.
                Dim comparisonVaultId As String = If(Not String.IsNullOrWhiteSpace(localVaultId), localVaultId, item.VaultId)
                If Not VaultIdMatchesExpected(comparisonVaultId, onlineVaultId) Then
                    result.OnlineState = ProfilePasswordChangeCheckState.Failed
                    result.OnlineMessage = "VaultId der Online-Vault stimmt nicht mit dem lokalen Stand überein. Erwartet: " & DisplayVaultId(comparisonVaultId) & " / Online: " & DisplayVaultId(onlineVaultId)
                    Return result
                End If

                result.OnlineState = ProfilePasswordChangeCheckState.Ready
                result.OnlineMessage = "Online-Vault ist erreichbar und vollständig lesbar."
                Return result
            Catch ex As FileNotFoundException
                result.OnlineState = ProfilePasswordChangeCheckState.Failed
                result.OnlineMessage = ex.Message
                Return result
            Catch ex As Exception
                result.OnlineState = ProfilePasswordChangeCheckState.Failed
                result.OnlineMessage = "Online-Vault konnte nicht geprüft werden: " & ex.Message
                Return result
            Finally
                SecureZeroSafe(onlineBytes)
            End Try
        End Function

        ''' <summary>
        ''' Builds all candidates for a change without touching active originals or key files.
        ''' Order: preflight, session and secret checks, a snapshot of key slot ids, the optional
        ''' profile-only marker, the profile candidate with a new root secret, then a local
        ''' candidate and, if online, a remote candidate for each linked vault. Every failure calls
        ''' CleanupPreparedCandidates with the partly filled result and returns with Success False.
        ''' Each call gets a fresh transaction id.
        ''' </summary>
        Public Shared Function PreparePasswordChange(newPasswordBytes As Byte(), Optional profileOnly As Boolean = False) As ProfilePasswordChangePrepareResult
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            Dim result As New ProfilePasswordChangePrepareResult() With {
                .TransactionId = Guid.NewGuid().ToString("N"),
                .ProfileOnly = profileOnly
            }

            WriteChangeLog(If(profileOnly, "Vorbereitung | gestartet | Nur Profil", "Vorbereitung | gestartet"))

            ' Checked before the preflight, so a blank password does not trigger network checks.
            If newPasswordBytes Is Nothing OrElse newPasswordBytes.Length = 0 Then
                result.Message = "Neues Profilpasswort fehlt."
                Return result
            End If

            Dim preflight = RunPreflight(profileOnly)
            If preflight Is Nothing OrElse Not preflight.Success OrElse preflight.Inventory Is Nothing Then
                result.Message = If(preflight?.Message, "Die Vorprüfung ist nicht vollständig erfolgreich.")
                Return result
            End If

            result.ProfilePath = preflight.Inventory.ProfilePath
            result.ProfileId = preflight.Inventory.ProfileId
            Dim profilePath As String = result.ProfilePath
            Dim rootSecret As Byte() = Nothing
            Dim oldPasswordBytes As Byte() = Nothing
            Dim storage As StorageSettings = Nothing
            Dim storageFailure As String = Nothing

            Try
                If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
                    result.Message = "Das aktive Profil hat sich geändert."
                    Return result
                End If

                rootSecret = SessionManager.GetRootSecretCopy()
                ' The root secret must be exactly 32 bytes. A copy of any other length is treated
                ' as missing.
                If rootSecret Is Nothing OrElse rootSecret.Length <> 32 Then
                    result.Message = "RootSecret der aktiven Sitzung fehlt."
                    Return result
                End If

                oldPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
                If oldPasswordBytes Is Nothing OrElse oldPasswordBytes.Length = 0 Then
                    result.Message = "Bisheriges Standard-/Vault-Passwort der aktiven Sitzung fehlt."
                    Return result
                End If

                ' Compares the old and new password bytes in constant time. An unchanged password
                ' is refused before any file is written.
                If ByteArraysEqual(oldPasswordBytes, newPasswordBytes) Then
                    result.Message = "Das neue Profilpasswort entspricht dem bisherigen Passwort."
                    Return result
                End If

                If Not profileOnly Then
                    storage = LoadStorageSnapshot(profilePath, storageFailure)
                    If storage Is Nothing Then
                        result.Message = "Speichereinstellungen konnten nicht geladen werden: " & storageFailure
                        Return result
                    End If
                End If

                ' The envelope is read again so that the on-disk ProfileId is compared with the
                ' inventory snapshot. A file replaced after the preflight is caught here.
                Dim currentEnvelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(profilePath)
                If currentEnvelope Is Nothing OrElse Not String.Equals(currentEnvelope.ProfileId, result.ProfileId, StringComparison.Ordinal) Then
                    result.Message = "Profil-Envelope hat sich seit der Vorprüfung geändert."
                    Return result
                End If

                ' Records the key ids of all current USB and device slots. After commit,
                ' DeleteRetiredKeyFiles removes USB key files whose probed id is in this list.
                If currentEnvelope.UsbKeySlots IsNot Nothing Then
                    result.RetiredUsbKeyIds = currentEnvelope.UsbKeySlots _
                        .Where(Function(slot) slot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(slot.KeyId)) _
                        .Select(Function(slot) slot.KeyId.Trim()) _
                        .Distinct(StringComparer.OrdinalIgnoreCase) _
                        .ToList()
                End If

                If currentEnvelope.DeviceLoginSlots IsNot Nothing Then
                    result.RetiredDeviceKeyIds = currentEnvelope.DeviceLoginSlots _
                        .Where(Function(slot) slot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(slot.KeyId)) _
                        .Select(Function(slot) slot.KeyId.Trim()) _
                        .Distinct(StringComparer.OrdinalIgnoreCase) _
                        .ToList()
                End If

                ' The marker is written before the candidate and is named from the full profile
                ' path, e.g. 'Work.hpf.passwordchange.<id>.profileonly.marker'.
                ' TryDetectLoginRecovery derives the same name from the transaction id.
                If profileOnly Then
                    result.ProfileOnlyMarkerFilePath = BuildProfileOnlyMarkerPath(profilePath, result.TransactionId)
                    EnsureProfileOnlyMarkerTargetFree(result.ProfileOnlyMarkerFilePath)
                    ' The content is fixed text; recovery only checks whether the file exists.
                    File.WriteAllText(result.ProfileOnlyMarkerFilePath, "HEIMDALL_PROFILE_ONLY_PASSWORD_CHANGE")
                    WriteChangeLog("Profil | Nur-Profil-Marker erstellt")
                End If

                result.ProfileCandidateFilePath = BuildLocalCandidatePath(profilePath, result.TransactionId, "profile")
                result.ProfileRenameFilePath = BuildTransactionArtifactPath(profilePath, result.TransactionId, "rename", "profile")
                result.ProfileCleanupFilePath = BuildTransactionArtifactPath(profilePath, result.TransactionId, "cleanup", "profile")
                ' The rename and cleanup targets must not exist yet. These calls only check paths
                ' and create folders; they write no files.
                EnsureTransactionArtifactTargetFree(result.ProfileRenameFilePath)
                EnsureTransactionArtifactTargetFree(result.ProfileCleanupFilePath)

                WriteChangeLog("Profil | neuer Kandidat wird vorbereitet")
                ' storageFailure is reused as the failure output here, so its earlier value from
                ' LoadStorageSnapshot is overwritten.
                If Not ProfileFileService.CreatePasswordResetCandidate(profilePath, result.ProfileCandidateFilePath, rootSecret, newPasswordBytes, result.RemovedUsbSlotCount, result.RemovedDeviceSlotCount, storageFailure) Then
                    result.Message = "Profil-Kandidat konnte nicht vorbereitet werden: " & storageFailure
                    CleanupPreparedCandidates(result)
                    Return result
                End If

                result.ProfilePrepared = True
                WriteChangeLog("Profil | Kandidat erstellt und verifiziert | neues RootSecret | USB-/Device-Slots entfernt")

                If profileOnly Then
                    WriteChangeLog("Tresore | Nur-Profil-Modus | keine Tresordatei wird vorbereitet oder verändert")
                Else
                    ' Unlinked vaults get no candidate. Each candidate is added to the result
                    ' before it is prepared, so a failure midway still lets
                    ' CleanupPreparedCandidates find its paths.
                    For Each item In preflight.Inventory.Vaults
                        If item Is Nothing OrElse Not item.IsLinked Then Continue For
                        Dim candidate As New ProfilePasswordChangePreparedVaultCandidate() With {
                            .Kind = item.Kind,
                            .DisplayName = item.DisplayName,
                            .VaultId = item.VaultId,
                            .SourceLocalFilePath = item.LocalFilePath,
                            .OnlineRequired = item.OnlineRequired,
                            .SourceOnlineFileName = item.OnlineFileName
                        }
                        result.VaultCandidates.Add(candidate)

                        candidate.LocalCandidateFilePath = BuildLocalCandidatePath(item.LocalFilePath, result.TransactionId, "local")
                        candidate.LocalRenameFilePath = BuildTransactionArtifactPath(item.LocalFilePath, result.TransactionId, "rename", "local")
                        EnsureTransactionArtifactTargetFree(candidate.LocalRenameFilePath)

                        If Not PrepareLocalVaultCandidate(item, candidate.LocalCandidateFilePath, oldPasswordBytes, newPasswordBytes, storageFailure) Then
                            result.Message = item.DisplayName & " (lokal) konnte nicht vorbereitet werden: " & storageFailure
                            CleanupPreparedCandidates(result)
                            Return result
                        End If
                        candidate.LocalPrepared = True

                        If item.OnlineRequired Then
                            candidate.OnlineCandidateFileName = BuildCandidateFileName(item.OnlineFileName, result.TransactionId, "online")
                            candidate.OnlineRenameFileName = BuildTransactionArtifactFileName(item.OnlineFileName, result.TransactionId, "rename", "online")
                            If Not PrepareOnlineVaultCandidate(item, storage, candidate.OnlineCandidateFileName, result.TransactionId, oldPasswordBytes, newPasswordBytes, candidate.RemoteCandidateDisplayPath, storageFailure) Then
                                result.Message = item.DisplayName & " (online) konnte nicht vorbereitet werden: " & storageFailure
                                CleanupPreparedCandidates(result)
                                Return result
                            End If
                            candidate.OnlinePrepared = True
                        End If
                    Next
                End If

                ' Second session check after the slow work. A profile switch during preparation
                ' discards all candidates.
                If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
                    result.Message = "Das aktive Profil hat sich während der Vorbereitung geändert."
                    CleanupPreparedCandidates(result)
                    Return result
                End If

                ' Final existence checks catch candidates that disappeared from disk between
                ' creation and return.
                If String.IsNullOrWhiteSpace(result.ProfileCandidateFilePath) OrElse Not File.Exists(result.ProfileCandidateFilePath) Then
                    result.Message = "Interner Prepare-Fehler: Der Profil-Kandidat wurde nach der Prüfung nicht auf dem Datenträger gefunden. Pfad: " & If(result.ProfileCandidateFilePath, "(leer)")
                    CleanupPreparedCandidates(result)
                    Return result
                End If

                For Each candidate In result.VaultCandidates
                    If candidate Is Nothing OrElse Not candidate.LocalPrepared Then Continue For
                    If String.IsNullOrWhiteSpace(candidate.LocalCandidateFilePath) OrElse Not File.Exists(candidate.LocalCandidateFilePath) Then
                        result.Message = "Interner Prepare-Fehler: Der lokale Kandidat für " & candidate.DisplayName & " wurde nach der Prüfung nicht auf dem Datenträger gefunden. Pfad: " & If(candidate.LocalCandidateFilePath, "(leer)")
                        CleanupPreparedCandidates(result)
                        Return result
                    End If
                Next

                result.Success = True
                If profileOnly Then
                    WriteChangeLog("Vorbereitung | abgeschlossen | Nur Profil bereit")
                    result.Message = "Das neue Profil wurde vorbereitet und geprüft. Lokale und Online-Tresore wurden weder vorbereitet noch verändert. Das Profil besitzt ein neues RootSecret und keine alten USB-/Device-Slots."
                Else
                    WriteChangeLog("Vorbereitung | abgeschlossen | alle Kandidaten bereit")
                    result.Message = "Alle Kandidaten wurden mit dem neuen Passwort vorbereitet und geprüft. Das Profil besitzt bereits ein neues RootSecret und keine alten USB-/Device-Slots. Aktive Originaldateien und Key-Dateien wurden noch nicht verändert."
                End If
                Return result
            Catch ex As Exception
                result.Message = ex.Message
                CleanupPreparedCandidates(result)
                Return result
            Finally
                SecureZeroSafe(rootSecret)
                SecureZeroSafe(oldPasswordBytes)
            End Try
            End Using
        End Function

        ''' <summary>
        ''' Removes, on a best-effort basis, everything Prepare created: the profile candidate, the
        ''' profile-only marker, local candidates, leftover staging files and remote candidates.
        ''' Commit also calls it when the final verification fails. Local deletes ignore errors.
        ''' Remote deletes run only for candidates that reached OnlinePrepared, and only when
        ''' storage can be loaded for the still-active profile; otherwise the remote candidates
        ''' remain.
        ''' </summary>
        Public Shared Sub CleanupPreparedCandidates(prepared As ProfilePasswordChangePrepareResult)
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            If prepared Is Nothing Then Return
            TryDeleteLocalCandidate(prepared.ProfileCandidateFilePath)
            TryDeleteLocalCandidate(prepared.ProfileOnlyMarkerFilePath)
            If prepared.VaultCandidates IsNot Nothing Then
                For Each candidate In prepared.VaultCandidates
                    If candidate Is Nothing Then Continue For
                    TryDeleteLocalCandidate(candidate.LocalCandidateFilePath)
                    If candidate.OnlineRequired AndAlso
                       Not String.IsNullOrWhiteSpace(candidate.SourceLocalFilePath) AndAlso
                       Not String.IsNullOrWhiteSpace(candidate.SourceOnlineFileName) AndAlso
                       Not String.IsNullOrWhiteSpace(prepared.TransactionId) Then
                        TryDeleteLocalCandidate(BuildEncryptedStagingPath(candidate.SourceLocalFilePath, candidate.SourceOnlineFileName, prepared.TransactionId))
                    End If
                Next
            End If

            Dim hasOnlineCandidates As Boolean = prepared.VaultCandidates IsNot Nothing AndAlso
                prepared.VaultCandidates.Any(Function(c) c IsNot Nothing AndAlso c.OnlinePrepared AndAlso Not String.IsNullOrWhiteSpace(c.OnlineCandidateFileName))
            If Not hasOnlineCandidates Then Return

            Dim failureReason As String = Nothing
            Dim storage = LoadStorageSnapshot(prepared.ProfilePath, failureReason)
            If storage Is Nothing Then Return

            For Each candidate In prepared.VaultCandidates
                If candidate Is Nothing OrElse Not candidate.OnlinePrepared OrElse String.IsNullOrWhiteSpace(candidate.OnlineCandidateFileName) Then Continue For
                Try
                    DeleteOnlineCandidate(storage, candidate.OnlineCandidateFileName)
                Catch
                End Try
            Next
            End Using
        End Sub

        ''' <summary>
        ''' Copies the active vault to the candidate path after deleting any stale candidate; the
        ''' copy never overwrites. It then re-wraps the copy from the old to the new password,
        ''' removes any '&lt;candidate&gt;.bak' file, and verifies that the candidate opens with the
        ''' new password and carries the expected VaultId. The original file is only read.
        ''' </summary>
        Private Shared Function PrepareLocalVaultCandidate(item As ProfilePasswordChangeVaultInventoryItem,
                                                           candidateFilePath As String,
                                                           oldPasswordBytes As Byte(),
                                                           newPasswordBytes As Byte(),
                                                           ByRef failureReason As String) As Boolean
            failureReason = Nothing
            Try
                If item Is Nothing Then
                    failureReason = "Vault-Inventareintrag fehlt."
                    Return False
                End If

                If String.IsNullOrWhiteSpace(item.LocalFilePath) OrElse Not File.Exists(item.LocalFilePath) Then
                    failureReason = "Lokale Vault-Datei wurde nicht gefunden."
                    Return False
                End If

                EnsureLocalCandidateTargetFree(candidateFilePath)
                WriteChangeLog($"{item.DisplayName} | Lokal | Kopie wird erstellt")
                File.Copy(item.LocalFilePath, candidateFilePath, False)
                WriteChangeLog($"{item.DisplayName} | Lokal | Kopie erstellt")
                WriteChangeLog($"{item.DisplayName} | Lokal | Passwortschutz wird neu gewrappt")
                If Not InvokeVaultPasswordRewrap(item.Kind, candidateFilePath, oldPasswordBytes, newPasswordBytes, failureReason) Then
                    WriteChangeLog($"{item.DisplayName} | Lokal | FEHLER beim Rewrap | {failureReason}")
                    Return False
                End If
                WriteChangeLog($"{item.DisplayName} | Lokal | Rewrap abgeschlossen")
                TryDeleteCandidateBackup(candidateFilePath)

                Dim candidateVaultId As String = String.Empty
                If Not ValidateLocalVault(item.Kind, candidateFilePath, newPasswordBytes, candidateVaultId, failureReason) Then Return False

                If Not VaultIdMatchesExpected(item.VaultId, candidateVaultId) Then
                    failureReason = "VaultId des lokalen Kandidaten stimmt nicht mit der Profilzuordnung überein."
                    WriteChangeLog($"{item.DisplayName} | Lokal | FEHLER | VaultId stimmt nicht")
                    Return False
                End If
                WriteChangeLog($"{item.DisplayName} | Lokal | Kandidat mit neuem Passwort verifiziert")

                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            Finally
                ' Any failure reason that is set deletes the partial candidate, for returned
                ' failures and for exceptions alike. On success every step has left failureReason
                ' as Nothing.
                If Not String.IsNullOrWhiteSpace(failureReason) Then
                    TryDeleteLocalCandidate(candidateFilePath)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Downloads the active online vault and writes it to a local staging file. It re-wraps and
        ''' validates that file with the new password, uploads it under the candidate name, and
        ''' downloads it again to validate the stored copy. The staging file is deleted on every
        ''' path, and on failure the remote candidate is deleted too. remoteDisplayPath gets the
        ''' read-back path only on success.
        ''' </summary>
        Private Shared Function PrepareOnlineVaultCandidate(item As ProfilePasswordChangeVaultInventoryItem,
                                                            storage As StorageSettings,
                                                            remoteCandidateFileName As String,
                                                            transactionId As String,
                                                            oldPasswordBytes As Byte(),
                                                            newPasswordBytes As Byte(),
                                                            ByRef remoteDisplayPath As String,
                                                            ByRef failureReason As String) As Boolean
            failureReason = Nothing
            remoteDisplayPath = String.Empty

            Dim activeOldBytes As Byte() = Nothing
            Dim candidateEncryptedBytes As Byte() = Nothing
            Dim relistBytes As Byte() = Nothing
            Dim stagingPath As String = String.Empty

            Try
                Dim activeRemoteDisplayPath As String = String.Empty
                WriteChangeLog($"{item.DisplayName} | Online | aktiver Stand wird geladen")
                activeOldBytes = DownloadOnlineVaultBytes(storage, item.OnlineFileName, activeRemoteDisplayPath)
                WriteChangeLog($"{item.DisplayName} | Online | aktiver Stand geladen")
                ' An empty download is refused before anything is written locally.
                If activeOldBytes Is Nothing OrElse activeOldBytes.Length = 0 Then
                    failureReason = "Online-Vault enthält keine Daten."
                    Return False
                End If

                stagingPath = BuildEncryptedStagingPath(item.LocalFilePath, item.OnlineFileName, transactionId)
                EnsureLocalCandidateTargetFree(stagingPath)
                WriteChangeLog($"{item.DisplayName} | Online | verschlüsseltes Staging wird lokal erstellt")
                File.WriteAllBytes(stagingPath, activeOldBytes)
                WriteChangeLog($"{item.DisplayName} | Online | Staging-Passwortschutz wird neu gewrappt")

                If Not InvokeVaultPasswordRewrap(item.Kind, stagingPath, oldPasswordBytes, newPasswordBytes, failureReason) Then
                    WriteChangeLog($"{item.DisplayName} | Online | FEHLER beim Staging-Rewrap | {failureReason}")
                    Return False
                End If
                WriteChangeLog($"{item.DisplayName} | Online | Staging-Rewrap abgeschlossen")
                TryDeleteCandidateBackup(stagingPath)

                Dim candidateVaultId As String = String.Empty
                If Not ValidateLocalVault(item.Kind, stagingPath, newPasswordBytes, candidateVaultId, failureReason) Then Return False
                If Not VaultIdMatchesExpected(item.VaultId, candidateVaultId) Then
                    failureReason = "VaultId des vorbereiteten Online-Kandidaten ist ungültig."
                    Return False
                End If
                WriteChangeLog($"{item.DisplayName} | Online | Staging mit neuem Passwort verifiziert")

                candidateEncryptedBytes = File.ReadAllBytes(stagingPath)
                WriteChangeLog($"{item.DisplayName} | Online | neuer Kandidat wird hochgeladen")
                UploadOnlineCandidate(storage, remoteCandidateFileName, candidateEncryptedBytes, remoteDisplayPath)
                WriteChangeLog($"{item.DisplayName} | Online | neuer Kandidat hochgeladen")

                Dim relistDisplayPath As String = String.Empty
                WriteChangeLog($"{item.DisplayName} | Online | Kandidat wird zurückgelesen und geprüft")
                relistBytes = DownloadOnlineVaultBytes(storage, remoteCandidateFileName, relistDisplayPath)
                Dim relistVaultId As String = String.Empty
                If Not ValidateVaultBytes(item.Kind, relistBytes, newPasswordBytes, relistVaultId, failureReason) Then Return False
                If Not VaultIdMatchesExpected(item.VaultId, relistVaultId) Then
                    failureReason = "VaultId des zurückgelesenen Online-Kandidaten ist ungültig."
                    Return False
                End If

                remoteDisplayPath = relistDisplayPath
                WriteChangeLog($"{item.DisplayName} | Online | Kandidat verifiziert")
                Return True
            Catch ex As Exception
                WriteChangeLog($"{item.DisplayName} | Online | FEHLER | {ex.Message}")
                failureReason = ex.Message
                Return False
            Finally
                SecureZeroSafe(activeOldBytes)
                SecureZeroSafe(candidateEncryptedBytes)
                SecureZeroSafe(relistBytes)
                TryDeleteLocalCandidate(stagingPath)
                If Not String.IsNullOrWhiteSpace(stagingPath) Then
                    WriteChangeLog($"{item.DisplayName} | Online | lokales Staging bereinigt")
                End If

                ' The remote delete is tried even if the upload never happened.
                ' DeleteOnlineCandidate treats a missing file as done: SFTP checks Exists first,
                ' and FTP accepts the 'file unavailable' status.
                If Not String.IsNullOrWhiteSpace(failureReason) Then
                    Try
                        DeleteOnlineCandidate(storage, remoteCandidateFileName)
                    Catch
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' Calls the public static RewrapVaultPassword(String, Byte(), Byte(), ByRef String) of the
        ''' vault kind's service through reflection, and turns the outcome into a Boolean plus a
        ''' reason. The ByRef reason is read from the parameters array after Invoke. A Nothing
        ''' result, or False without a reason, gets a generic reason. An exception thrown inside the
        ''' method is unwrapped to its own message.
        ''' </summary>
        Private Shared Function InvokeVaultPasswordRewrap(kind As ProfilePasswordChangeVaultKind,
                                                          filePath As String,
                                                          oldPasswordBytes As Byte(),
                                                          newPasswordBytes As Byte(),
                                                          ByRef failureReason As String) As Boolean
            failureReason = Nothing
            Dim vaultType As Type = Nothing
            Select Case kind
                Case ProfilePasswordChangeVaultKind.PasswordManager
                    vaultType = GetType(PasswordVaultFileService)
                Case ProfilePasswordChangeVaultKind.Notes
                    vaultType = GetType(NotesVaultFileService)
                Case ProfilePasswordChangeVaultKind.Urls
                    vaultType = GetType(UrlVaultFileService)
                Case Else
                    failureReason = "Unbekannter Vault-Typ."
                    Return False
            End Select

            ' The signature must match exactly. An overload with other parameter types yields
            ' Nothing and a clear failure instead of an invocation error.
            Dim method As MethodInfo = vaultType.GetMethod(
                "RewrapVaultPassword",
                BindingFlags.Public Or BindingFlags.Static,
                Nothing,
                New Type() {GetType(String), GetType(Byte()), GetType(Byte()), GetType(String).MakeByRefType()},
                Nothing)

            If method Is Nothing Then
                failureReason = vaultType.Name & " besitzt keine passende RewrapVaultPassword-Methode."
                Return False
            End If

            Dim parameters As Object() = {filePath, oldPasswordBytes, newPasswordBytes, Nothing}
            Try
                Dim rawResult As Object = method.Invoke(Nothing, parameters)
                If parameters(3) IsNot Nothing Then failureReason = Convert.ToString(parameters(3))
                If rawResult Is Nothing Then
                    If String.IsNullOrWhiteSpace(failureReason) Then failureReason = "Vault-Rewrap lieferte kein Ergebnis."
                    Return False
                End If

                Dim result As Boolean = Convert.ToBoolean(rawResult)
                If Not result AndAlso String.IsNullOrWhiteSpace(failureReason) Then failureReason = "Vault konnte nicht neu gewrappt werden."
                Return result
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                failureReason = ex.InnerException.Message
                Return False
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends to the full profile path, extension included, so the marker ends in '.marker'
        ''' and the '*.hpf' scans never list it. Blank inputs give an empty path, which
        ''' EnsureProfileOnlyMarkerTargetFree rejects.
        ''' </summary>
        Private Shared Function BuildProfileOnlyMarkerPath(profilePath As String, transactionId As String) As String
            If String.IsNullOrWhiteSpace(profilePath) OrElse String.IsNullOrWhiteSpace(transactionId) Then Return String.Empty
            Return profilePath & ".passwordchange." & transactionId & ".profileonly.marker"
        End Function

        ''' <summary>
        ''' Throws instead of deleting, so an existing marker with the same id is never overwritten.
        ''' </summary>
        Private Shared Sub EnsureProfileOnlyMarkerTargetFree(markerPath As String)
            If String.IsNullOrWhiteSpace(markerPath) Then Throw New InvalidOperationException("Pfad für den Nur-Profil-Marker fehlt.")
            If File.Exists(markerPath) Then Throw New IOException("Ein Nur-Profil-Marker dieser Transaktion existiert bereits.")
        End Sub

        ''' <summary>
        ''' Places the candidate next to its source; a source without a folder falls back to the
        ''' current directory.
        ''' </summary>
        Private Shared Function BuildLocalCandidatePath(sourceFilePath As String, transactionId As String, role As String) As String
            Dim directoryPath As String = Path.GetDirectoryName(sourceFilePath)
            If String.IsNullOrWhiteSpace(directoryPath) Then directoryPath = Environment.CurrentDirectory
            Return Path.Combine(directoryPath, BuildCandidateFileName(Path.GetFileName(sourceFilePath), transactionId, role))
        End Function

        ''' <summary>
        ''' Builds '&lt;base&gt;.passwordchange.&lt;id&gt;.&lt;role&gt;.tmp&lt;ext&gt;'. Example:
        ''' 'Work.hpf' with role 'profile' gives 'Work.passwordchange.&lt;id&gt;.profile.tmp.hpf',
        ''' which FindProfileArtifacts finds with the state 'passwordchange'. Keeping the original
        ''' extension last lets the profile and vault scans match the file. A blank base becomes
        ''' 'HeimdallCandidate'.
        ''' </summary>
        Private Shared Function BuildCandidateFileName(sourceFileName As String, transactionId As String, role As String) As String
            Dim name As String = Path.GetFileName((If(sourceFileName, String.Empty)).Trim())
            Dim extension As String = Path.GetExtension(name)
            Dim baseName As String = Path.GetFileNameWithoutExtension(name)
            If String.IsNullOrWhiteSpace(baseName) Then baseName = "HeimdallCandidate"
            Return baseName & ".passwordchange." & transactionId & "." & role & ".tmp" & extension
        End Function

        ''' <summary>
        ''' Staging for an online vault lives in the local vault's folder but is named after the
        ''' online file, with role 'online-staging'. The folder is created as a side effect.
        ''' </summary>
        Private Shared Function BuildEncryptedStagingPath(referenceLocalFilePath As String, sourceFileName As String, transactionId As String) As String
            Dim directoryPath As String = Path.GetDirectoryName(referenceLocalFilePath)
            If String.IsNullOrWhiteSpace(directoryPath) Then directoryPath = Environment.CurrentDirectory
            Directory.CreateDirectory(directoryPath)
            Return Path.Combine(directoryPath, BuildCandidateFileName(sourceFileName, transactionId, "online-staging"))
        End Function

        Private Shared Function BuildTransactionArtifactPath(sourceFilePath As String, transactionId As String, stateName As String, role As String) As String
            Dim directoryPath As String = Path.GetDirectoryName(sourceFilePath)
            If String.IsNullOrWhiteSpace(directoryPath) Then directoryPath = Environment.CurrentDirectory
            Return Path.Combine(directoryPath, BuildTransactionArtifactFileName(Path.GetFileName(sourceFilePath), transactionId, stateName, role))
        End Function

        ''' <summary>
        ''' Same shape as candidate names, but with a variable state. Example: 'Work.hpv' with state
        ''' 'rename' and role 'local' gives 'Work.rename.&lt;id&gt;.local.tmp.hpv'. A blank base
        ''' becomes 'HeimdallArtifact'.
        ''' </summary>
        Private Shared Function BuildTransactionArtifactFileName(sourceFileName As String, transactionId As String, stateName As String, role As String) As String
            Dim name As String = Path.GetFileName((If(sourceFileName, String.Empty)).Trim())
            Dim extension As String = Path.GetExtension(name)
            Dim baseName As String = Path.GetFileNameWithoutExtension(name)
            If String.IsNullOrWhiteSpace(baseName) Then baseName = "HeimdallArtifact"
            Return baseName & "." & stateName & "." & transactionId & "." & role & ".tmp" & extension
        End Function

        ''' <summary>
        ''' Rename and cleanup artifacts can be the only copy of a previous state, so an existing
        ''' file aborts with IOException instead of being replaced.
        ''' </summary>
        Private Shared Sub EnsureTransactionArtifactTargetFree(filePath As String)
            If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Transaktionspfad fehlt.", NameOf(filePath))
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then Directory.CreateDirectory(directoryPath)
            If File.Exists(filePath) Then Throw New IOException("Transaktionsdatei existiert bereits: " & filePath)
        End Sub

        ''' <summary>
        ''' Unlike transaction artifacts, stale candidates are disposable and are deleted so that
        ''' the new copy can be written.
        ''' </summary>
        Private Shared Sub EnsureLocalCandidateTargetFree(filePath As String)
            If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Kandidatenpfad fehlt.", NameOf(filePath))
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then Directory.CreateDirectory(directoryPath)
            If File.Exists(filePath) Then File.Delete(filePath)
        End Sub

        ''' <summary>
        ''' Ignores delete errors and always also tries the '.bak' file next to it.
        ''' </summary>
        Private Shared Sub TryDeleteLocalCandidate(filePath As String)
            If String.IsNullOrWhiteSpace(filePath) Then Return
            Try
                If File.Exists(filePath) Then File.Delete(filePath)
            Catch
            End Try
            TryDeleteCandidateBackup(filePath)
        End Sub

        Private Shared Sub TryDeleteCandidateBackup(candidateFilePath As String)
            If String.IsNullOrWhiteSpace(candidateFilePath) Then Return
            Dim backupPath As String = candidateFilePath & ".bak"
            Try
                If File.Exists(backupPath) Then File.Delete(backupPath)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Nothing on either side is never equal, and a length mismatch returns early. Arrays of
        ''' equal length are compared in constant time. Two empty arrays count as equal.
        ''' </summary>
        Private Shared Function ByteArraysEqual(left As Byte(), right As Byte()) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            If left.Length <> right.Length Then Return False
            If left.Length = 0 Then Return True
            Return CryptographicOperations.FixedTimeEquals(left, right)
        End Function
        ''' <summary>
        ''' Puts the prepared transaction live. After re-verifying the old and new states, each
        ''' vault is first switched locally by renaming. Online, a verified backup of the old remote
        ''' file is uploaded first, then the active name is overwritten. The profile comes last: old
        ''' file to rename name, candidate to active name, reload with the new password, then the
        ''' session is replaced. Renaming the profile rename file to the cleanup name is the point
        ''' of no return.
        ''' </summary>
        Public Shared Function CommitPreparedPasswordChange(prepared As ProfilePasswordChangePrepareResult,
                                                            newPasswordBytes As Byte()) As ProfilePasswordChangeCommitResult
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            Dim result As New ProfilePasswordChangeCommitResult()
            WriteChangeLog("Commit | gestartet")

            If prepared Is Nothing OrElse Not prepared.Success Then
                result.Message = "Keine vollständig vorbereitete Passwortwechsel-Transaktion vorhanden."
                Return result
            End If

            If newPasswordBytes Is Nothing OrElse newPasswordBytes.Length = 0 Then
                result.Message = "Neues Profilpasswort fehlt."
                Return result
            End If

            Dim oldPasswordBytes As Byte() = Nothing
            Dim oldRootSecret As Byte() = Nothing
            Dim candidateRootSecret As Byte() = Nothing
            Dim candidateDefaultPasswordBytes As Byte() = Nothing
            Dim newProfile As UserProfile = Nothing
            Dim storage As StorageSettings = Nothing
            Dim failureReason As String = Nothing
            Dim cleanupMarkerCreated As Boolean = False

            Try
                If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, prepared.ProfilePath, StringComparison.OrdinalIgnoreCase) Then
                    result.Message = "Das aktive Profil hat sich seit Prepare geändert."
                    Return result
                End If

                oldPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
                oldRootSecret = SessionManager.GetRootSecretCopy()
                If oldPasswordBytes Is Nothing OrElse oldPasswordBytes.Length = 0 Then
                    result.Message = "Bisheriges Vault-Passwort der aktiven Sitzung fehlt."
                    Return result
                End If
                If oldRootSecret Is Nothing OrElse oldRootSecret.Length <> 32 Then
                    result.Message = "Bisheriges RootSecret der aktiven Sitzung fehlt."
                    Return result
                End If

                ' Storage is needed only when some candidate is online. Profile-only transactions
                ' have no vault candidates.
                If prepared.VaultCandidates IsNot Nothing AndAlso prepared.VaultCandidates.Any(Function(c) c IsNot Nothing AndAlso c.OnlineRequired) Then
                    storage = LoadStorageSnapshot(prepared.ProfilePath, failureReason)
                    If storage Is Nothing Then
                        result.Message = "Speichereinstellungen konnten nicht geladen werden: " & failureReason
                        Return result
                    End If
                End If

                WriteChangeLog(If(prepared.ProfileOnly, "Commit | finale Transaktionsprüfung gestartet | Nur Profil", "Commit | finale Transaktionsprüfung gestartet"))
                ' This failure happens before any active file is moved, so discarding the
                ' candidates is enough.
                If Not VerifyPreparedTransaction(prepared, storage, oldPasswordBytes, newPasswordBytes, oldRootSecret, newProfile, candidateRootSecret, candidateDefaultPasswordBytes, failureReason) Then
                    result.Message = "Finale Prüfung fehlgeschlagen: " & failureReason
                    WriteChangeLog("Commit | finale Transaktionsprüfung FEHLER | " & failureReason)
                    CleanupPreparedCandidates(prepared)
                    Return result
                End If
                WriteChangeLog("Commit | finale Transaktionsprüfung erfolgreich")

                ' Vaults are switched before the profile, so an interruption leaves the old
                ' profile active, and login recovery rolls the vaults back from their rename
                ' files. The counters record how far the loop got.
                For Each candidate In prepared.VaultCandidates
                    If candidate Is Nothing Then Continue For
                    CommitLocalCandidate(candidate, newPasswordBytes)
                    candidate.LocalCommitted = True
                    result.LocalVaultsCommitted += 1

                    If candidate.OnlineRequired AndAlso candidate.OnlinePrepared Then
                        ' The remote backup must exist and be verified before the active remote
                        ' file is overwritten, because the remote side has no rename step here.
                        CreateRemoteRenameCopy(storage, candidate, oldPasswordBytes)
                        candidate.OnlineRenamePrepared = True
                        CommitRemoteCandidate(storage, candidate, newPasswordBytes)
                        candidate.OnlineCommitted = True
                        result.OnlineVaultsCommitted += 1
                    End If
                Next

                ' Checked again right before the move, because Move cannot overwrite. An existing
                ' rename file aborts before the profile is touched.
                EnsureTransactionArtifactTargetFree(prepared.ProfileRenameFilePath)
                WriteChangeLog("Profil | ALT wird in Rename-Stand umbenannt")
                ' The order matters. After the first move the active name is free. If the second
                ' move fails, login recovery finds the rename file and moves it back.
                File.Move(prepared.ProfilePath, prepared.ProfileRenameFilePath)
                WriteChangeLog("Profil | NEU wird auf aktiven Profilnamen umbenannt")
                File.Move(prepared.ProfileCandidateFilePath, prepared.ProfilePath)
                prepared.ProfileCommitted = True
                result.ProfileCommitted = True

                ' The buffers from verification are zeroed and loaded again from the file that is
                ' now active, so the session gets its secrets from exactly the file the next login
                ' will read.
                SecureZeroSafe(candidateRootSecret)
                SecureZeroSafe(candidateDefaultPasswordBytes)
                candidateRootSecret = Nothing
                candidateDefaultPasswordBytes = Nothing
                newProfile = ProfileFileService.LoadProfile(prepared.ProfilePath, newPasswordBytes, candidateRootSecret, candidateDefaultPasswordBytes)
                If newProfile Is Nothing OrElse candidateRootSecret Is Nothing OrElse candidateRootSecret.Length <> 32 OrElse
                   candidateDefaultPasswordBytes Is Nothing OrElse candidateDefaultPasswordBytes.Length = 0 Then
                    Throw New InvalidDataException("Das aktivierte neue Profil konnte nicht vollständig verifiziert werden.")
                End If
                ' Compared with the old secret copy taken at the start of the commit.
                If ByteArraysEqual(oldRootSecret, candidateRootSecret) Then
                    Throw New InvalidDataException("Das aktivierte Profil verwendet unerwartet noch das alte RootSecret.")
                End If

                Dim activeEnvelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(prepared.ProfilePath)
                ' An envelope that fails to load skips this check. Only an envelope that still
                ' lists slots throws.
                If activeEnvelope IsNot Nothing AndAlso
                   ((activeEnvelope.UsbKeySlots IsNot Nothing AndAlso activeEnvelope.UsbKeySlots.Any(Function(x) x IsNot Nothing)) OrElse
                    (activeEnvelope.DeviceLoginSlots IsNot Nothing AndAlso activeEnvelope.DeviceLoginSlots.Any(Function(x) x IsNot Nothing))) Then
                    Throw New InvalidDataException("Das neue Profil enthält noch USB-/Device-Login-Slots.")
                End If

                WriteChangeLog("Profil | neuer aktiver Stand vollständig verifiziert")
                WriteChangeLog("Session | wird auf neues RootSecret und neues Passwort umgestellt")
                ' The session is replaced before the cleanup marker exists, so any exception up to
                ' the marker move still ends with RecoveryRequired.
                SessionManager.ReplaceCurrentSessionAfterCredentialRotation(newProfile, candidateRootSecret, prepared.ProfilePath, candidateDefaultPasswordBytes)
                result.SessionUpdated = True
                WriteChangeLog("Session | erfolgreich auf neuen Zustand umgestellt")

                EnsureTransactionArtifactTargetFree(prepared.ProfileCleanupFilePath)
                WriteChangeLog("Commit | Profil-Rename wird atomar zum Cleanup-Marker")
                ' Renaming the old profile to the cleanup name is the commit point. From here,
                ' detection sees CleanupOnly instead of Rollback, and the old profile no longer
                ' exists under a rename name.
                File.Move(prepared.ProfileRenameFilePath, prepared.ProfileCleanupFilePath)
                cleanupMarkerCreated = True
                WriteChangeLog("Commit | Abschlussmarker gesetzt | kein Rollback auf ALT mehr")
                result.CleanupMarkerFilePath = prepared.ProfileCleanupFilePath

                WriteChangeLog("Cleanup | alte USB-/Device-Key-Dateien werden bereinigt")
                ' Key and artifact cleanup mostly collect warnings instead of throwing. If an
                ' exception still escapes, the Catch reports success because the marker exists.
                DeleteRetiredKeyFiles(prepared, result)
                WriteChangeLog("Cleanup | Transaktionsdateien werden bereinigt")
                FinishCommittedCleanup(prepared, storage, result)
                result.Success = True
                WriteChangeLog(If(result.CleanupPending, "Abschluss | Passwort geändert | Cleanup noch offen", "Abschluss | Passwortwechsel vollständig abgeschlossen"))
                If prepared.ProfileOnly Then
                    result.Message = If(result.CleanupPending,
                    "Profilpasswort wurde erfolgreich geändert. Die Tresore blieben unverändert; nichtkritisches Cleanup ist noch offen.",
                    "Profilpasswort wurde erfolgreich geändert. Lokale und Online-Tresore wurden nicht verändert.")
                Else
                    result.Message = If(result.CleanupPending,
                    "Profilpasswort wurde erfolgreich geändert. Der neue Zustand ist aktiv; nichtkritisches Cleanup ist noch offen.",
                    "Profilpasswort wurde erfolgreich geändert und vollständig abgeschlossen.")
                End If

                Return result
            Catch ex As Exception
                ' After the marker the new state is final. The result reports success with pending
                ' cleanup, and the marker stays for the next login.
                If cleanupMarkerCreated Then
                    result.Success = True
                    result.CleanupPending = True
                    result.CleanupMarkerFilePath = prepared.ProfileCleanupFilePath
                    result.Message = "Profilpasswort wurde geändert. Cleanup konnte nicht vollständig abgeschlossen werden: " & ex.Message
                    result.Warnings.Add(ex.Message)
                    Return result
                End If

                ' Before the marker nothing is undone here. Rollback is left to the login recovery
                ' methods, which depend on the files staying exactly as they are.
                WriteChangeLog("Commit | UNTERBROCHEN | Login-Recovery erforderlich | " & ex.Message)
                result.Success = False
                result.RecoveryRequired = True
                result.Message = "Passwortwechsel wurde während der Umschaltung unterbrochen: " & ex.Message & " Die vorhandenen Transaktionsdateien wurden nicht verändert."
                Return result
            Finally
                SecureZeroSafe(oldPasswordBytes)
                SecureZeroSafe(oldRootSecret)
                SecureZeroSafe(candidateRootSecret)
                SecureZeroSafe(candidateDefaultPasswordBytes)
            End Try
            End Using
        End Function

        ''' <summary>
        ''' Final gate before commit. The active profile must still open with the old root secret
        ''' and have the prepared ProfileId. The candidate must open with the new password, have a
        ''' 32-byte root secret different from the old one, use the new password as its default file
        ''' password, and have no USB or device slots. Every vault candidate is checked: old local
        ''' and online with the old password, new local and online with the new one.
        ''' </summary>
        Private Shared Function VerifyPreparedTransaction(prepared As ProfilePasswordChangePrepareResult,
                                                          storage As StorageSettings,
                                                          oldPasswordBytes As Byte(),
                                                          newPasswordBytes As Byte(),
                                                          oldRootSecret As Byte(),
                                                          ByRef newProfile As UserProfile,
                                                          ByRef newRootSecret As Byte(),
                                                          ByRef newDefaultPasswordBytes As Byte(),
                                                          ByRef failureReason As String) As Boolean
            failureReason = Nothing
            newProfile = Nothing
            newRootSecret = Nothing
            newDefaultPasswordBytes = Nothing

            Try
                If Not File.Exists(prepared.ProfilePath) Then
                    failureReason = "Aktives altes Profil fehlt."
                    Return False
                End If
                If Not File.Exists(prepared.ProfileCandidateFilePath) Then
                    failureReason = "Vorbereiteter Profil-Kandidat fehlt."
                    Return False
                End If

                Dim activePayload As ProfilePayload = Nothing
                If Not ProfileFileService.LoadPayloadWithRootSecret(prepared.ProfilePath, oldRootSecret, activePayload, failureReason) Then Return False
                If activePayload Is Nothing OrElse Not String.Equals(activePayload.ProfileId, prepared.ProfileId, StringComparison.Ordinal) Then
                    failureReason = "Das aktive alte Profil gehört nicht mehr zur vorbereiteten Transaktion."
                    Return False
                End If

                newProfile = ProfileFileService.LoadProfile(prepared.ProfileCandidateFilePath, newPasswordBytes, newRootSecret, newDefaultPasswordBytes)
                If newProfile Is Nothing OrElse newRootSecret Is Nothing OrElse newRootSecret.Length <> 32 Then
                    failureReason = "Profil-Kandidat konnte mit dem neuen Passwort nicht geöffnet werden."
                    Return False
                End If
                If ByteArraysEqual(oldRootSecret, newRootSecret) Then
                    failureReason = "Profil-Kandidat besitzt kein neues RootSecret."
                    Return False
                End If
                If Not ByteArraysEqual(newPasswordBytes, newDefaultPasswordBytes) Then
                    failureReason = "DefaultFilePasswordBytes des Profil-Kandidaten entsprechen nicht dem neuen Passwort."
                    Return False
                End If

                Dim candidateEnvelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(prepared.ProfileCandidateFilePath)
                If candidateEnvelope Is Nothing OrElse Not String.Equals(candidateEnvelope.ProfileId, prepared.ProfileId, StringComparison.Ordinal) Then
                    failureReason = "Profil-Kandidat besitzt eine unerwartete ProfileId."
                    Return False
                End If
                If candidateEnvelope.UsbKeySlots IsNot Nothing AndAlso candidateEnvelope.UsbKeySlots.Any(Function(x) x IsNot Nothing) Then
                    failureReason = "Profil-Kandidat enthält noch USB-Slots."
                    Return False
                End If
                If candidateEnvelope.DeviceLoginSlots IsNot Nothing AndAlso candidateEnvelope.DeviceLoginSlots.Any(Function(x) x IsNot Nothing) Then
                    failureReason = "Profil-Kandidat enthält noch Device-Login-Slots."
                    Return False
                End If

                For Each candidate In prepared.VaultCandidates
                    If candidate Is Nothing Then Continue For

                    Dim vaultId As String = String.Empty
                    ' ValidateLocalVault fills failureReason, which is then prefixed with the
                    ' vault name and a state label.
                    If Not ValidateLocalVault(candidate.Kind, candidate.SourceLocalFilePath, oldPasswordBytes, vaultId, failureReason) OrElse
                       Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                        failureReason = candidate.DisplayName & " (ALT lokal) ist nicht mehr gültig: " & failureReason
                        Return False
                    End If

                    vaultId = String.Empty
                    If Not ValidateLocalVault(candidate.Kind, candidate.LocalCandidateFilePath, newPasswordBytes, vaultId, failureReason) OrElse
                       Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                        failureReason = candidate.DisplayName & " (NEU lokal) ist nicht mehr gültig: " & failureReason
                        Return False
                    End If

                    If candidate.OnlineRequired Then
                        Dim onlineBytes As Byte() = Nothing
                        Try
                            Dim onlineDisplayPath As String = Nothing
                            onlineBytes = DownloadOnlineVaultBytes(storage, candidate.SourceOnlineFileName, onlineDisplayPath)
                            vaultId = String.Empty
                            If Not ValidateVaultBytes(candidate.Kind, onlineBytes, oldPasswordBytes, vaultId, failureReason) OrElse
                               Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                                failureReason = candidate.DisplayName & " (ALT online) ist nicht mehr gültig: " & failureReason
                                Return False
                            End If
                        Finally
                            SecureZeroSafe(onlineBytes)
                        End Try

                        Try
                            Dim candidateDisplayPath As String = Nothing
                            onlineBytes = DownloadOnlineVaultBytes(storage, candidate.OnlineCandidateFileName, candidateDisplayPath)
                            vaultId = String.Empty
                            If Not ValidateVaultBytes(candidate.Kind, onlineBytes, newPasswordBytes, vaultId, failureReason) OrElse
                               Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                                failureReason = candidate.DisplayName & " (NEU online) ist nicht mehr gültig: " & failureReason
                                Return False
                            End If
                        Finally
                            SecureZeroSafe(onlineBytes)
                        End Try
                    End If
                Next

                Return True
            Catch ex As Exception
                failureReason = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Moves the active vault to its rename path, moves the candidate onto the active name, and
        ''' validates it with the new password. Any problem throws, and the caller's Catch turns
        ''' that into a recovery-required result. If the second move fails, the active name is empty
        ''' and recovery restores it from the rename file.
        ''' </summary>
        Private Shared Sub CommitLocalCandidate(candidate As ProfilePasswordChangePreparedVaultCandidate, newPasswordBytes As Byte())
            If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))
            If Not File.Exists(candidate.SourceLocalFilePath) Then Throw New FileNotFoundException("Aktive Vault fehlt.", candidate.SourceLocalFilePath)
            If Not File.Exists(candidate.LocalCandidateFilePath) Then Throw New FileNotFoundException("Vault-Kandidat fehlt.", candidate.LocalCandidateFilePath)
            EnsureTransactionArtifactTargetFree(candidate.LocalRenameFilePath)
            WriteChangeLog($"{candidate.DisplayName} | Lokal | ALT wird in Rename-Stand umbenannt")
            File.Move(candidate.SourceLocalFilePath, candidate.LocalRenameFilePath)
            WriteChangeLog($"{candidate.DisplayName} | Lokal | NEU wird auf aktiven Dateinamen umbenannt")
            File.Move(candidate.LocalCandidateFilePath, candidate.SourceLocalFilePath)

            Dim vaultId As String = String.Empty
            Dim failureReason As String = Nothing
            If Not ValidateLocalVault(candidate.Kind, candidate.SourceLocalFilePath, newPasswordBytes, vaultId, failureReason) OrElse
               Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                WriteChangeLog($"{candidate.DisplayName} | Lokal | FEHLER bei Aktivierungsprüfung | " & failureReason)
                Throw New InvalidDataException(candidate.DisplayName & ": aktivierte lokale Vault ist mit NEU ungültig. " & failureReason)
            End If
            WriteChangeLog($"{candidate.DisplayName} | Lokal | neuer aktiver Stand verifiziert")
        End Sub

        ''' <summary>
        ''' Copies the current remote vault byte for byte to the online rename name, then downloads
        ''' the copy to confirm that it opens with the old password and has the expected VaultId.
        ''' RecoverOnlineVaultToOld later uploads this copy back.
        ''' </summary>
        Private Shared Sub CreateRemoteRenameCopy(storage As StorageSettings,
                                                  candidate As ProfilePasswordChangePreparedVaultCandidate,
                                                  oldPasswordBytes As Byte())
            Dim activeBytes As Byte() = Nothing
            Dim renameBytes As Byte() = Nothing
            Try
                Dim activeDisplayPath As String = Nothing
                WriteChangeLog($"{candidate.DisplayName} | Online | ALT wird für Rename-Sicherung geladen")
                activeBytes = DownloadOnlineVaultBytes(storage, candidate.SourceOnlineFileName, activeDisplayPath)

                Dim renameDisplayPath As String = Nothing
                WriteChangeLog($"{candidate.DisplayName} | Online | Rename-Sicherung wird hochgeladen")
                UploadOnlineCandidate(storage, candidate.OnlineRenameFileName, activeBytes, renameDisplayPath)

                Dim relistDisplayPath As String = Nothing
                renameBytes = DownloadOnlineVaultBytes(storage, candidate.OnlineRenameFileName, relistDisplayPath)
                Dim vaultId As String = String.Empty
                Dim failureReason As String = Nothing
                If Not ValidateVaultBytes(candidate.Kind, renameBytes, oldPasswordBytes, vaultId, failureReason) OrElse
                   Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                    WriteChangeLog($"{candidate.DisplayName} | Online | FEHLER bei Rename-Sicherung | " & failureReason)
                    Throw New InvalidDataException(candidate.DisplayName & ": Online-Rename-Stand konnte nicht verifiziert werden. " & failureReason)
                End If
                WriteChangeLog($"{candidate.DisplayName} | Online | Rename-Sicherung verifiziert")
            Finally
                SecureZeroSafe(activeBytes)
                SecureZeroSafe(renameBytes)
            End Try
        End Sub

        ''' <summary>
        ''' Downloads the remote candidate, uploads it over the active remote name, and reads the
        ''' active file back to validate it with the new password. The overwrite replaces the old
        ''' remote state, which then survives only as the rename copy made just before.
        ''' </summary>
        Private Shared Sub CommitRemoteCandidate(storage As StorageSettings,
                                                 candidate As ProfilePasswordChangePreparedVaultCandidate,
                                                 newPasswordBytes As Byte())
            Dim candidateBytes As Byte() = Nothing
            Dim activeBytes As Byte() = Nothing
            Try
                Dim candidateDisplayPath As String = Nothing
                WriteChangeLog($"{candidate.DisplayName} | Online | NEU-Kandidat wird geladen")
                candidateBytes = DownloadOnlineVaultBytes(storage, candidate.OnlineCandidateFileName, candidateDisplayPath)

                Dim activeDisplayPath As String = Nothing
                WriteChangeLog($"{candidate.DisplayName} | Online | NEU wird auf aktiven Online-Namen geschrieben")
                UploadOnlineCandidate(storage, candidate.SourceOnlineFileName, candidateBytes, activeDisplayPath)

                Dim relistDisplayPath As String = Nothing
                activeBytes = DownloadOnlineVaultBytes(storage, candidate.SourceOnlineFileName, relistDisplayPath)
                Dim vaultId As String = String.Empty
                Dim failureReason As String = Nothing
                If Not ValidateVaultBytes(candidate.Kind, activeBytes, newPasswordBytes, vaultId, failureReason) OrElse
                   Not VaultIdMatchesExpected(candidate.VaultId, vaultId) Then
                    WriteChangeLog($"{candidate.DisplayName} | Online | FEHLER bei Aktivierungsprüfung | " & failureReason)
                    Throw New InvalidDataException(candidate.DisplayName & ": aktivierte Online-Vault ist mit NEU ungültig. " & failureReason)
                End If
                WriteChangeLog($"{candidate.DisplayName} | Online | neuer aktiver Stand verifiziert")
            Finally
                SecureZeroSafe(candidateBytes)
                SecureZeroSafe(activeBytes)
            End Try
        End Sub
        ''' <summary>
        ''' Removes the transaction leftovers after the commit point and records warnings. Local
        ''' rename and staging files and the remote rename and candidate files count toward
        ''' completeness; candidate remnants are removed silently. The cleanup marker is deleted
        ''' only when everything counted was removed, and the profile-only marker only after that,
        ''' so a pending cleanup keeps both markers for CompleteLoginRecovery.
        ''' </summary>
        Private Shared Sub FinishCommittedCleanup(prepared As ProfilePasswordChangePrepareResult,
                                                 storage As StorageSettings,
                                                 result As ProfilePasswordChangeCommitResult)
            Dim fullyRemoved As Boolean = True
            For Each candidate In prepared.VaultCandidates
                If candidate Is Nothing Then Continue For
                WriteChangeLog($"{candidate.DisplayName} | Cleanup | lokaler Rename-Stand wird entfernt")
                fullyRemoved = TryDeleteRequiredFile(candidate.LocalRenameFilePath, result.Warnings) AndAlso fullyRemoved
                WriteChangeLog($"{candidate.DisplayName} | Cleanup | lokaler Kandidatenrest wird entfernt")
                TryDeleteLocalCandidate(candidate.LocalCandidateFilePath)
                If candidate.OnlineRequired AndAlso
                   Not String.IsNullOrWhiteSpace(candidate.SourceLocalFilePath) AndAlso
                   Not String.IsNullOrWhiteSpace(candidate.SourceOnlineFileName) AndAlso
                   Not String.IsNullOrWhiteSpace(prepared.TransactionId) Then
                    Dim encryptedStaging As String = BuildEncryptedStagingPath(candidate.SourceLocalFilePath, candidate.SourceOnlineFileName, prepared.TransactionId)
                    WriteChangeLog($"{candidate.DisplayName} | Cleanup | lokales Online-Staging wird entfernt")
                    fullyRemoved = TryDeleteRequiredFile(encryptedStaging, result.Warnings) AndAlso fullyRemoved
                End If
                If storage IsNot Nothing AndAlso candidate.OnlineRequired Then
                    WriteChangeLog($"{candidate.DisplayName} | Cleanup | Online-Rename wird entfernt")
                    fullyRemoved = TryDeleteRequiredOnline(storage, candidate.OnlineRenameFileName, result.Warnings) AndAlso fullyRemoved
                    WriteChangeLog($"{candidate.DisplayName} | Cleanup | Online-Kandidat wird entfernt")
                    fullyRemoved = TryDeleteRequiredOnline(storage, candidate.OnlineCandidateFileName, result.Warnings) AndAlso fullyRemoved
                End If
            Next

            ' The commit moved the profile candidate onto the active name, so this normally finds
            ' nothing.
            TryDeleteLocalCandidate(prepared.ProfileCandidateFilePath)

            If fullyRemoved Then
                WriteChangeLog("Profil | Cleanup | Abschlussmarker wird entfernt")
                fullyRemoved = TryDeleteRequiredFile(prepared.ProfileCleanupFilePath, result.Warnings)
            End If
            result.CleanupPending = Not fullyRemoved
            If Not result.CleanupPending AndAlso prepared.ProfileOnly AndAlso Not String.IsNullOrWhiteSpace(prepared.ProfileOnlyMarkerFilePath) Then
                Try
                    TryDeleteLocalCandidate(prepared.ProfileOnlyMarkerFilePath)
                    WriteChangeLog("Profil | Nur-Profil-Marker bereinigt")
                Catch
                End Try
            End If
            WriteChangeLog(If(result.CleanupPending, "Cleanup | nicht vollständig | Marker bleibt erhalten", "Cleanup | vollständig abgeschlossen"))
            If result.CleanupPending Then result.CleanupMarkerFilePath = prepared.ProfileCleanupFilePath
        End Sub

        ''' <summary>
        ''' Wraps the retrying delete and, on failure, adds a warning with the path and the reason.
        ''' A blank or missing path counts as deleted.
        ''' </summary>
        Private Shared Function TryDeleteRequiredFile(filePath As String, warnings As List(Of String)) As Boolean
            Dim localFailure As String = Nothing
            If TryDeleteFileWithRetry(filePath, localFailure) Then Return True
            If warnings IsNot Nothing Then
                warnings.Add("Transaktionsdatei konnte nicht gelöscht werden: " & filePath & If(String.IsNullOrWhiteSpace(localFailure), String.Empty, " (" & localFailure & ")"))
            End If
            Return False
        End Function

        ''' <summary>
        ''' Tries up to five times, waiting 100 ms between attempts, so at most 400 ms in total. A
        ''' read-only attribute is cleared before each delete. Success means the file no longer
        ''' exists, not merely that Delete returned. When all attempts fail, the last reason is
        ''' reported.
        ''' </summary>
        Private Shared Function TryDeleteFileWithRetry(filePath As String,
                                                       ByRef failureReason As String) As Boolean
            failureReason = Nothing
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Return True
            Dim attempt As Integer = 1
            Do
                Try
                    If File.Exists(filePath) Then
                        Try
                            Dim attributes As FileAttributes = File.GetAttributes(filePath)
                            If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                File.SetAttributes(filePath, attributes And (Not FileAttributes.ReadOnly))
                            End If
                        Catch
                        End Try
                        File.Delete(filePath)
                    End If
                    If Not File.Exists(filePath) Then
                        failureReason = Nothing
                        Return True
                    End If
                    failureReason = "Datei ist nach dem Löschversuch weiterhin vorhanden."
                Catch ex As Exception
                    failureReason = ex.Message
                End Try
                ' No pause after the fifth attempt: attempt becomes 6 and the loop ends.
                If attempt < 5 Then Thread.Sleep(100)
                attempt += 1
            Loop While attempt <= 5
            Return Not File.Exists(filePath)
        End Function

        ''' <summary>
        ''' Remote counterpart of TryDeleteRequiredFile. Unlike the local version, it needs a
        ''' warnings list that is not Nothing.
        ''' </summary>
        Private Shared Function TryDeleteRequiredOnline(storage As StorageSettings, fileName As String, warnings As List(Of String)) As Boolean
            If String.IsNullOrWhiteSpace(fileName) Then Return True
            Try
                DeleteOnlineCandidate(storage, fileName)
                Return True
            Catch ex As Exception
                warnings.Add("Online-Transaktionsdatei konnte nicht gelöscht werden: " & fileName & " (" & ex.Message & ")")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the profile's default device key file, if present, and any reachable USB key
        ''' file whose probed KeyId is in RetiredUsbKeyIds. Only ready removable drives are scanned,
        ''' in their root and in a 'Heimdall' subfolder, without recursion. Each failure becomes a
        ''' warning, so key cleanup never changes the commit result.
        ''' </summary>
        Private Shared Sub DeleteRetiredKeyFiles(prepared As ProfilePasswordChangePrepareResult,
                                                 result As ProfilePasswordChangeCommitResult)
            Try
                ' The device key path is looked up by ProfileId, and the file is deleted whether
                ' or not its id is in RetiredDeviceKeyIds.
                Dim deviceKeyPath As String = ProfileFileService.GetDefaultDeviceKeyFilePath(prepared.ProfileId, Nothing)
                If File.Exists(deviceKeyPath) Then
                    Dim reason As String = Nothing
                    If ProfileFileService.DeleteLocalDeviceKeyFile(deviceKeyPath, reason) Then
                        result.DeletedDeviceKeyFiles += 1
                        WriteChangeLog("Device-Login | alte lokale Key-Datei entfernt")
                    ElseIf Not String.IsNullOrWhiteSpace(reason) Then
                        result.Warnings.Add("Device-Key konnte nicht gelöscht werden: " & reason)
                    End If
                End If
            Catch ex As Exception
                result.Warnings.Add("Device-Key-Cleanup fehlgeschlagen: " & ex.Message)
            End Try

            If prepared.RetiredUsbKeyIds Is Nothing OrElse prepared.RetiredUsbKeyIds.Count = 0 Then Return
            Dim retiredIds As New HashSet(Of String)(prepared.RetiredUsbKeyIds, StringComparer.OrdinalIgnoreCase)
            Dim inspectedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each drive In DriveInfo.GetDrives()
                Try
                    ' An error on one drive becomes a warning, and the loop continues with the
                    ' next drive.
                    If Not drive.IsReady OrElse drive.DriveType <> DriveType.Removable Then Continue For
                    Dim root As String = drive.RootDirectory.FullName
                    Dim candidates As New List(Of String)()
                    Dim heimdallFolder As String = Path.Combine(root, "Heimdall")
                    If Directory.Exists(heimdallFolder) Then candidates.AddRange(Directory.GetFiles(heimdallFolder, "*.huk", SearchOption.TopDirectoryOnly))
                    candidates.AddRange(Directory.GetFiles(root, "*.huk", SearchOption.TopDirectoryOnly))

                    For Each keyPath In candidates
                        ' HashSet.Add returns False for a path already seen, so each file is
                        ' probed only once.
                        If Not inspectedPaths.Add(keyPath) Then Continue For
                        Try
                            Dim probe = AuthenticationService.ProbeUsbKey(keyPath)
                            If probe IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(probe.KeyId) AndAlso retiredIds.Contains(probe.KeyId) Then
                                File.Delete(keyPath)
                                result.DeletedUsbKeyFiles += 1
                                WriteChangeLog("USB-Login | alte erreichbare Key-Datei entfernt")
                            End If
                        Catch ex As Exception
                            result.Warnings.Add("USB-Key konnte nicht gelöscht werden (" & keyPath & "): " & ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    result.Warnings.Add("USB-Laufwerk konnte beim Key-Cleanup nicht vollständig geprüft werden: " & ex.Message)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Opens the file with the given password through the vault service for the kind. Returns
        ''' True only for a successful load with a non-blank VaultId, which is returned trimmed. The
        ''' decrypted payload goes to the service's ClearSensitiveData in the Finally on every path.
        ''' A missing file or an unknown kind fails with a reason.
        ''' </summary>
        Private Shared Function ValidateLocalVault(kind As ProfilePasswordChangeVaultKind,
                                                   filePath As String,
                                                   masterPasswordBytes As Byte(),
                                                   ByRef vaultId As String,
                                                   ByRef failureReason As String) As Boolean
            vaultId = String.Empty
            failureReason = Nothing
            If String.IsNullOrWhiteSpace(filePath) Then
                failureReason = "Lokaler Vault-Pfad fehlt."
                Return False
            End If
            If Not File.Exists(filePath) Then
                failureReason = "Lokale Vault-Datei wurde nicht gefunden: " & filePath
                Return False
            End If

            Select Case kind
                Case ProfilePasswordChangeVaultKind.PasswordManager
                    Dim payload As PasswordVaultPayload = Nothing
                    Try
                        If Not PasswordVaultFileService.LoadVaultWithPassword(filePath, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        PasswordVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case ProfilePasswordChangeVaultKind.Notes
                    Dim payload As NotesVaultPayload = Nothing
                    Try
                        If Not NotesVaultFileService.LoadVaultWithPassword(filePath, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        NotesVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case ProfilePasswordChangeVaultKind.Urls
                    Dim payload As UrlVaultPayload = Nothing
                    Try
                        If Not UrlVaultFileService.LoadVaultWithPassword(filePath, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        UrlVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case Else
                    failureReason = "Unbekannter Vault-Typ."
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' The same checks as ValidateLocalVault, applied to encrypted bytes already in memory;
        ''' used for downloaded online vaults.
        ''' </summary>
        Private Shared Function ValidateVaultBytes(kind As ProfilePasswordChangeVaultKind,
                                                   encryptedBytes As Byte(),
                                                   masterPasswordBytes As Byte(),
                                                   ByRef vaultId As String,
                                                   ByRef failureReason As String) As Boolean
            vaultId = String.Empty
            failureReason = Nothing

            Select Case kind
                Case ProfilePasswordChangeVaultKind.PasswordManager
                    Dim payload As PasswordVaultPayload = Nothing
                    Try
                        If Not PasswordVaultFileService.LoadVaultWithPasswordFromBytes(encryptedBytes, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        PasswordVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case ProfilePasswordChangeVaultKind.Notes
                    Dim payload As NotesVaultPayload = Nothing
                    Try
                        If Not NotesVaultFileService.LoadVaultWithPasswordFromBytes(encryptedBytes, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        NotesVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case ProfilePasswordChangeVaultKind.Urls
                    Dim payload As UrlVaultPayload = Nothing
                    Try
                        If Not UrlVaultFileService.LoadVaultWithPasswordFromBytes(encryptedBytes, masterPasswordBytes, payload, failureReason) Then Return False
                        vaultId = If(payload?.VaultId, String.Empty).Trim()
                        Return Not String.IsNullOrWhiteSpace(vaultId)
                    Finally
                        UrlVaultFileService.ClearSensitiveData(payload)
                    End Try

                Case Else
                    failureReason = "Unbekannter Vault-Typ."
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Chooses the transport by protocol, with a blank protocol treated as plain FTP. Unknown
        ''' protocols throw. Both transports raise FileNotFoundException for a missing remote file.
        ''' </summary>
        Private Shared Function DownloadOnlineVaultBytes(storage As StorageSettings,
                                                         onlineFileName As String,
                                                         ByRef remoteDisplayPath As String) As Byte()
            remoteDisplayPath = String.Empty
            Dim protocol As String = If(storage?.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Select Case protocol
                Case "SFTP"
                    Return DownloadSftpFileToBytes(storage, onlineFileName, remoteDisplayPath)
                Case "FTPS", "FTP", ""
                    Return DownloadFtpFileToBytes(storage, onlineFileName, remoteDisplayPath)
                Case Else
                    Throw New InvalidOperationException("Online-Protokoll wird nicht unterstützt: " & protocol)
            End Select
        End Function

        ''' <summary>
        ''' Checks host, user name, a port between 1 and 65535, and the online file name. Then it
        ''' checks the credentials for the protocol: SFTP needs a password or an existing key file,
        ''' FTP and FTPS need a password. It does not test whether the server is reachable.
        ''' </summary>
        Private Shared Function ValidateOnlineStorageConfiguration(storage As StorageSettings,
                                                                   onlineFileName As String,
                                                                   ByRef failureReason As String) As Boolean
            failureReason = Nothing
            If storage Is Nothing Then
                failureReason = "Online-Speichereinstellungen fehlen."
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
            If storage.OnlinePort <= 0 OrElse storage.OnlinePort > 65535 Then
                failureReason = "Online-Port ist ungültig."
                Return False
            End If
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                failureReason = "Online-Dateiname fehlt."
                Return False
            End If

            Dim protocol As String = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Select Case protocol
                Case "SFTP"
                    If String.IsNullOrWhiteSpace(storage.OnlinePassword) AndAlso String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) Then
                        failureReason = "Für SFTP fehlt Passwort oder SSH-Key."
                        Return False
                    End If
                    If Not String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) AndAlso Not File.Exists(storage.SshPrivateKeyPath) Then
                        failureReason = "SSH-Key-Datei wurde nicht gefunden."
                        Return False
                    End If
                Case "FTPS", "FTP", ""
                    If String.IsNullOrWhiteSpace(storage.OnlinePassword) Then
                        failureReason = "Online-Passwort fehlt."
                        Return False
                    End If
                Case Else
                    failureReason = "Online-Protokoll wird nicht unterstützt: " & protocol
                    Return False
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Downloads with FtpWebRequest in binary passive mode, without keep-alive and with
        ''' 30-second timeouts. TLS is enabled only when the protocol text is 'FTPS'. The body is
        ''' read through the size limit.
        ''' </summary>
        Private Shared Function DownloadFtpFileToBytes(storage As StorageSettings,
                                                       onlineFileName As String,
                                                       ByRef remoteDisplayPath As String) As Byte()
            Dim remoteFilePath As String = CombineFtpRemotePath(NormalizeFtpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
            remoteDisplayPath = remoteFilePath

            Dim request As FtpWebRequest = CType(Net.WebRequest.Create(BuildFtpUri(storage, remoteFilePath)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            request.Credentials = New NetworkCredential(storage.OnlineUserName, If(storage.OnlinePassword, String.Empty))
            request.EnableSsl = String.Equals(If(storage.OnlineProtocol, String.Empty).Trim(), "FTPS", StringComparison.OrdinalIgnoreCase)
            request.UseBinary = True
            request.UsePassive = True
            request.KeepAlive = False
            request.Timeout = 30000
            request.ReadWriteTimeout = 30000

            Try
                Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
                    Using responseStream As Stream = response.GetResponseStream()
                        If responseStream Is Nothing Then
                            Throw New IOException("Online-Vault konnte nicht als Stream gelesen werden.")
                        End If
                        Return ReadStreamToLimitedBytes(responseStream)
                    End Using
                End Using
            Catch ex As WebException
                ' FTP status 550 (file unavailable) becomes FileNotFoundException, which callers
                ' use to recognise a missing backup. The error response is always closed, and
                ' other errors are rethrown unchanged.
                Dim ftpResponse = TryCast(ex.Response, FtpWebResponse)
                If ftpResponse IsNot Nothing Then
                    Try
                        If ftpResponse.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                            Throw New FileNotFoundException("Online-Vault wurde nicht gefunden: " & remoteFilePath, ex)
                        End If
                    Finally
                        ftpResponse.Close()
                    End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Uses an SSH.NET client that is created and called through reflection: connect, check
        ''' Exists, download into memory, then enforce the size limit. The client is disconnected
        ''' and disposed in the Finally, and disconnect errors are ignored.
        ''' </summary>
        Private Shared Function DownloadSftpFileToBytes(storage As StorageSettings,
                                                        onlineFileName As String,
                                                        ByRef remoteDisplayPath As String) As Byte()
            Dim remoteFilePath As String = CombineSftpRemotePath(NormalizeSftpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
            remoteDisplayPath = remoteFilePath

            Dim client As Object = Nothing
            Try
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")
                Dim exists = InvokeFunction(client, "Exists", remoteFilePath)
                If exists Is Nothing OrElse Not Convert.ToBoolean(exists) Then
                    Throw New FileNotFoundException("Online-Vault wurde nicht gefunden: " & remoteFilePath)
                End If

                Using memory As New MemoryStream()
                    InvokeObject(client, "DownloadFile", remoteFilePath, memory)
                    ' The limit is checked only after the whole file is in memory, unlike the FTP
                    ' path, which checks while reading.
                    Return ToLimitedByteArray(memory)
                End Using
            Finally
                If client IsNot Nothing Then
                    Try
                        InvokeObject(client, "Disconnect")
                    Catch
                    End Try
                    TryCast(client, IDisposable)?.Dispose()
                End If
            End Try
        End Function
        ''' <summary>
        ''' Builds an SftpClient through reflection, so SSH.NET is only needed when SFTP is used.
        ''' Without a key path it uses the constructor taking host, port, user and password. With a
        ''' key path it builds PrivateKeyFile, PrivateKeyAuthenticationMethod and ConnectionInfo,
        ''' and uses the passphrase only when one is set. Either client is passed through
        ''' SftpHostKeyTrust.Attach before it is returned.
        ''' </summary>
        Private Shared Function CreateSftpClient(storage As StorageSettings) As Object
            Dim sftpType As Type = ResolveType("Renci.SshNet.SftpClient, Renci.SshNet")
            If sftpType Is Nothing Then Throw New InvalidOperationException("SFTP benötigt SSH.NET (Renci.SshNet).")

            If String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) Then
                Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpType, storage.OnlineHost, storage.OnlinePort, storage.OnlineUserName, If(storage.OnlinePassword, String.Empty)), storage.OnlineHost, storage.OnlinePort)
            End If

            Dim privateKeyFileType As Type = ResolveType("Renci.SshNet.PrivateKeyFile, Renci.SshNet")
            Dim privateKeyAuthType As Type = ResolveType("Renci.SshNet.PrivateKeyAuthenticationMethod, Renci.SshNet")
            Dim connectionInfoType As Type = ResolveType("Renci.SshNet.ConnectionInfo, Renci.SshNet")
            Dim authenticationMethodType As Type = ResolveType("Renci.SshNet.AuthenticationMethod, Renci.SshNet")
            If privateKeyFileType Is Nothing OrElse privateKeyAuthType Is Nothing OrElse connectionInfoType Is Nothing OrElse authenticationMethodType Is Nothing Then
                Throw New InvalidOperationException("SSH.NET wurde gefunden, aber die benötigten SFTP-Typen konnten nicht geladen werden.")
            End If

            Dim keyFile As Object
            If String.IsNullOrWhiteSpace(storage.SshPrivateKeyPassphrase) Then
                keyFile = Activator.CreateInstance(privateKeyFileType, storage.SshPrivateKeyPath)
            Else
                keyFile = Activator.CreateInstance(privateKeyFileType, storage.SshPrivateKeyPath, storage.SshPrivateKeyPassphrase)
            End If

            ' Typed arrays come from Array.CreateInstance because the constructors take
            ' PrivateKeyFile and AuthenticationMethod parameter arrays, which an Object array
            ' would not match.
            Dim keyFileArray As Array = Array.CreateInstance(privateKeyFileType, 1)
            keyFileArray.SetValue(keyFile, 0)
            Dim authentication = Activator.CreateInstance(privateKeyAuthType, storage.OnlineUserName, keyFileArray)
            Dim authenticationArray As Array = Array.CreateInstance(authenticationMethodType, 1)
            authenticationArray.SetValue(authentication, 0)
            Dim connectionInfo = Activator.CreateInstance(connectionInfoType, storage.OnlineHost, storage.OnlinePort, storage.OnlineUserName, authenticationArray)
            Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpType, connectionInfo), storage.OnlineHost, storage.OnlinePort)
        End Function
        ''' <summary>
        ''' Tries Type.GetType with the assembly-qualified name first, then searches the already
        ''' loaded assemblies for the bare type name in front of the first comma. Returns Nothing
        ''' instead of throwing.
        ''' </summary>
        Private Shared Function ResolveType(assemblyQualifiedName As String) As Type
            Dim directType As Type = Type.GetType(assemblyQualifiedName, False)
            If directType IsNot Nothing Then Return directType
            Dim typeName As String = assemblyQualifiedName.Split(","c)(0)
            For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
                directType = assembly.GetType(typeName, False)
                If directType IsNot Nothing Then Return directType
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Late-bound call of a public instance method; OptionalParamBinding lets omitted optional
        ''' parameters bind. An exception thrown by the target is rethrown as the inner exception,
        ''' so FileNotFoundException and other types reach callers by their own type.
        ''' </summary>
        Private Shared Sub InvokeObject(target As Object, methodName As String, ParamArray args As Object())
            Try
                target.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.OptionalParamBinding, Nothing, target, args)
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Throw ex.InnerException
            End Try
        End Sub

        ''' <summary>
        ''' Same unwrapping as InvokeObject, but returns the call's result, which the callers use
        ''' for Exists.
        ''' </summary>
        Private Shared Function InvokeFunction(target As Object, methodName As String, ParamArray args As Object()) As Object
            Try
                Return target.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.OptionalParamBinding, Nothing, target, args)
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Throw ex.InnerException
            End Try
        End Function
        ''' <summary>
        ''' Reads in chunks of 65,536 bytes, since VB array bounds are inclusive. It throws as soon
        ''' as the running total exceeds MaxOnlineVaultBytes, before that chunk is stored, so the
        ''' memory stream never holds more than the limit. The chunk buffer is zeroed afterwards.
        ''' </summary>
        Private Shared Function ReadStreamToLimitedBytes(source As Stream) As Byte()
            Using memory As New MemoryStream()
                Dim buffer(65535) As Byte
                Dim totalBytes As Long = 0
                Try
                    Do
                        Dim readBytes As Integer = source.Read(buffer, 0, buffer.Length)
                        If readBytes <= 0 Then Exit Do
                        totalBytes += readBytes
                        If totalBytes > MaxOnlineVaultBytes Then Throw New InvalidDataException("Online-Vault ist ungewöhnlich groß.")
                        memory.Write(buffer, 0, readBytes)
                    Loop
                    Return memory.ToArray()
                Finally
                    SecureZeroSafe(buffer)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' A null stream gives an empty array. Otherwise the buffered length is checked against the
        ''' limit before copying.
        ''' </summary>
        Private Shared Function ToLimitedByteArray(memory As MemoryStream) As Byte()
            If memory Is Nothing Then Return Array.Empty(Of Byte)()
            If memory.Length > MaxOnlineVaultBytes Then Throw New InvalidDataException("Online-Vault ist ungewöhnlich groß.")
            Return memory.ToArray()
        End Function

        ''' <summary>
        ''' Refuses empty content before choosing the transport, so an empty array can never
        ''' overwrite a remote vault.
        ''' </summary>
        Private Shared Sub UploadOnlineCandidate(storage As StorageSettings,
                                                 onlineFileName As String,
                                                 content As Byte(),
                                                 ByRef remoteDisplayPath As String)
            remoteDisplayPath = String.Empty
            If content Is Nothing OrElse content.Length = 0 Then Throw New ArgumentException("Online-Kandidat enthält keine Daten.", NameOf(content))
            Dim protocol As String = If(storage?.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Select Case protocol
                Case "SFTP"
                    UploadSftpCandidate(storage, onlineFileName, content, remoteDisplayPath)
                Case "FTPS", "FTP", ""
                    UploadFtpCandidate(storage, onlineFileName, content, remoteDisplayPath)
                Case Else
                    Throw New InvalidOperationException("Online-Protokoll wird nicht unterstützt: " & protocol)
            End Select
        End Sub

        ''' <summary>
        ''' Uses the same FTP settings as the download. The response is fetched and disposed only to
        ''' complete the transfer and to turn server errors into exceptions.
        ''' </summary>
        Private Shared Sub UploadFtpCandidate(storage As StorageSettings,
                                              onlineFileName As String,
                                              content As Byte(),
                                              ByRef remoteDisplayPath As String)
            Dim remoteFilePath As String = CombineFtpRemotePath(NormalizeFtpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
            remoteDisplayPath = remoteFilePath
            Dim request As FtpWebRequest = CType(Net.WebRequest.Create(BuildFtpUri(storage, remoteFilePath)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.Credentials = New NetworkCredential(storage.OnlineUserName, If(storage.OnlinePassword, String.Empty))
            request.EnableSsl = String.Equals(If(storage.OnlineProtocol, String.Empty).Trim(), "FTPS", StringComparison.OrdinalIgnoreCase)
            request.UseBinary = True
            request.UsePassive = True
            request.KeepAlive = False
            request.Timeout = 30000
            request.ReadWriteTimeout = 30000
            request.ContentLength = content.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(content, 0, content.Length)
            End Using
            Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
            End Using
        End Sub

        ''' <summary>
        ''' Uploads from a read-only MemoryStream over the content. The True argument is passed as
        ''' the overwrite flag of SSH.NET's UploadFile, so an existing remote file is replaced.
        ''' </summary>
        Private Shared Sub UploadSftpCandidate(storage As StorageSettings,
                                               onlineFileName As String,
                                               content As Byte(),
                                               ByRef remoteDisplayPath As String)
            Dim remoteFilePath As String = CombineSftpRemotePath(NormalizeSftpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
            remoteDisplayPath = remoteFilePath
            Dim client As Object = Nothing
            Try
                client = CreateSftpClient(storage)
                InvokeObject(client, "Connect")
                Using memory As New MemoryStream(content, False)
                    InvokeObject(client, "UploadFile", memory, remoteFilePath, True)
                End Using
            Finally
                If client IsNot Nothing Then
                    Try
                        InvokeObject(client, "Disconnect")
                    Catch
                    End Try
                    TryCast(client, IDisposable)?.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a remote file if it exists. SFTP checks Exists first; FTP sends a delete and
        ''' treats status 550 as already gone. A missing storage or name does nothing. Other errors
        ''' propagate, and the caller decides whether they count.
        ''' </summary>
        Private Shared Sub DeleteOnlineCandidate(storage As StorageSettings, onlineFileName As String)
            If storage Is Nothing OrElse String.IsNullOrWhiteSpace(onlineFileName) Then Return
            Dim protocol As String = If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Select Case protocol
                Case "SFTP"
                    Dim client As Object = Nothing
                    Try
                        client = CreateSftpClient(storage)
                        InvokeObject(client, "Connect")
                        Dim remotePath As String = CombineSftpRemotePath(NormalizeSftpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
                        Dim exists = InvokeFunction(client, "Exists", remotePath)
                        If exists IsNot Nothing AndAlso Convert.ToBoolean(exists) Then InvokeObject(client, "DeleteFile", remotePath)
                    Finally
                        If client IsNot Nothing Then
                            Try
                                InvokeObject(client, "Disconnect")
                            Catch
                            End Try
                            TryCast(client, IDisposable)?.Dispose()
                        End If
                    End Try
                Case "FTPS", "FTP", ""
                    Dim remotePath As String = CombineFtpRemotePath(NormalizeFtpRemoteFolder(storage.OnlineRemotePath), onlineFileName)
                    Dim request As FtpWebRequest = CType(Net.WebRequest.Create(BuildFtpUri(storage, remotePath)), FtpWebRequest)
                    request.Method = WebRequestMethods.Ftp.DeleteFile
                    request.Credentials = New NetworkCredential(storage.OnlineUserName, If(storage.OnlinePassword, String.Empty))
                    request.EnableSsl = String.Equals(If(storage.OnlineProtocol, String.Empty).Trim(), "FTPS", StringComparison.OrdinalIgnoreCase)
                    request.UseBinary = True
                    request.UsePassive = True
                    request.KeepAlive = False
                    request.Timeout = 30000
                    request.ReadWriteTimeout = 30000
                    Try
                        Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
                        End Using
                    Catch ex As WebException
                        Dim ftpResponse = TryCast(ex.Response, FtpWebResponse)
                        If ftpResponse IsNot Nothing Then
                            Try
                                If ftpResponse.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then Return
                            Finally
                                ftpResponse.Close()
                            End Try
                        End If
                        Throw
                    End Try
                Case Else
                    Throw New InvalidOperationException("Online-Protokoll wird nicht unterstützt: " & protocol)
            End Select
        End Sub
        ''' <summary>
        ''' A vault counts as linked when it has a VaultId, when its local file exists, or when
        ''' online storage is on. Example: with a blank id, no local file and online off, the item
        ''' is unlinked, preflight reports NotRequired and Prepare skips it.
        ''' </summary>
        Private Shared Function BuildInventoryItem(kind As ProfilePasswordChangeVaultKind,
                                                   displayName As String,
                                                   vaultId As String,
                                                   localFilePath As String,
                                                   onlineRequired As Boolean,
                                                   onlineFileName As String) As ProfilePasswordChangeVaultInventoryItem
            Dim normalizedVaultId As String = If(vaultId, String.Empty).Trim()
            Dim isLinked As Boolean = Not String.IsNullOrWhiteSpace(normalizedVaultId) OrElse
                (Not String.IsNullOrWhiteSpace(localFilePath) AndAlso File.Exists(localFilePath))
            If onlineRequired Then isLinked = True

            Return New ProfilePasswordChangeVaultInventoryItem() With {
                .Kind = kind,
                .DisplayName = displayName,
                .VaultId = normalizedVaultId,
                .IsLinked = isLinked,
                .LocalFilePath = If(localFilePath, String.Empty),
                .OnlineRequired = onlineRequired,
                .OnlineFileName = If(onlineFileName, String.Empty)
            }
        End Function

        ''' <summary>
        ''' Returns an empty string when no name is set. Otherwise keeps only the base name and
        ''' forces '.hpv'.
        ''' </summary>
        Private Shared Function GetPasswordVaultLocalFileName(settings As PasswordManagerSettingsPayload) As String
            If settings Is Nothing Then Return String.Empty
            Return NormalizeFileNameWithExtension(FirstNonEmpty(settings.LocalFileName, settings.LocalFilePath, settings.OnlineFileName), ".hpv")
        End Function

        Private Shared Function GetPasswordVaultOnlineFileName(settings As PasswordManagerSettingsPayload) As String
            If settings Is Nothing Then Return String.Empty
            Return NormalizeFileNameWithExtension(FirstNonEmpty(settings.OnlineFileName, settings.LocalFileName, settings.LocalFilePath), ".hpv")
        End Function

        ''' <summary>
        ''' Uses the base of the source name, then the base of the profile name, then the fallback,
        ''' and appends the extension. Path exceptions from invalid characters are caught and
        ''' treated as blank.
        ''' </summary>
        Private Shared Function DeriveModuleFileName(sourceFileName As String,
                                                     profileName As String,
                                                     extension As String,
                                                     fallbackBaseName As String) As String
            Dim baseName As String = String.Empty

            Try
                baseName = Path.GetFileNameWithoutExtension(Path.GetFileName((If(sourceFileName, String.Empty)).Trim()))
            Catch
                baseName = String.Empty
            End Try

            If String.IsNullOrWhiteSpace(baseName) Then
                Try
                    baseName = Path.GetFileNameWithoutExtension((If(profileName, String.Empty)).Trim())
                Catch
                    baseName = String.Empty
                End Try
            End If

            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = fallbackBaseName
            End If

            Return baseName & extension
        End Function

        ''' <summary>
        ''' Drops any folder and extension and appends the given one: 'C:\V\Work.dat' with '.hpv'
        ''' gives 'Work.hpv'. Blank or invalid input returns an empty string.
        ''' </summary>
        Private Shared Function NormalizeFileNameWithExtension(value As String, extension As String) As String
            Try
                Dim fileName As String = Path.GetFileName((If(value, String.Empty)).Trim())
                If String.IsNullOrWhiteSpace(fileName) Then Return String.Empty
                Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
                If String.IsNullOrWhiteSpace(baseName) Then Return String.Empty
                Return baseName & extension
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Combines the storage folder with the bare file name, so any folder part of the name is
        ''' dropped, and makes the path absolute. Blank parts or invalid paths return an empty
        ''' string.
        ''' </summary>
        Private Shared Function ResolveLocalVaultPath(localStoragePath As String, vaultFileName As String) As String
            If String.IsNullOrWhiteSpace(localStoragePath) OrElse String.IsNullOrWhiteSpace(vaultFileName) Then Return String.Empty
            Try
                Return Path.GetFullPath(Path.Combine(localStoragePath.Trim(), Path.GetFileName(vaultFileName)))
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Returns the first value that is not blank, trimmed, or an empty string when all values
        ''' are blank.
        ''' </summary>
        Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
            If values Is Nothing Then Return String.Empty
            For Each value In values
                If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Reads the profile again with the session root secret and returns a detached copy of its
        ''' storage settings, so later code works on a stable snapshot. It refuses when the session
        ''' profile differs from profilePath. A payload without storage gives default settings.
        ''' </summary>
        Private Shared Function LoadStorageSnapshot(profilePath As String,
                                                    ByRef failureReason As String) As StorageSettings
            failureReason = Nothing
            Dim rootSecret As Byte() = Nothing

            Try
                If Not SessionManager.IsLoggedIn OrElse Not String.Equals(SessionManager.CurrentProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
                    failureReason = "Das aktive Profil hat sich geändert."
                    Return Nothing
                End If

                rootSecret = SessionManager.GetRootSecretCopy()
                If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                    failureReason = "Root-Secret der aktiven Sitzung fehlt."
                    Return Nothing
                End If

                Dim payload As ProfilePayload = Nothing
                If Not ProfileFileService.LoadPayloadWithRootSecret(profilePath, rootSecret, payload, failureReason) Then
                    Return Nothing
                End If

                Return CloneStorageSettings(payload?.Storage)
            Catch ex As Exception
                failureReason = ex.Message
                Return Nothing
            Finally
                SecureZeroSafe(rootSecret)
            End Try
        End Function

        ''' <summary>
        ''' Copies every field into a new object and turns Nothing strings into empty strings; the
        ''' port is copied as it is.
        ''' </summary>
        Private Shared Function CloneStorageSettings(source As StorageSettings) As StorageSettings
            If source Is Nothing Then Return New StorageSettings()
            Return New StorageSettings() With {
                .LocalStoragePath = If(source.LocalStoragePath, String.Empty),
                .OnlineProtocol = If(source.OnlineProtocol, String.Empty),
                .OnlineHost = If(source.OnlineHost, String.Empty),
                .OnlinePort = source.OnlinePort,
                .OnlineUserName = If(source.OnlineUserName, String.Empty),
                .OnlinePassword = If(source.OnlinePassword, String.Empty),
                .SshPrivateKeyPath = If(source.SshPrivateKeyPath, String.Empty),
                .SshPrivateKeyPassphrase = If(source.SshPrivateKeyPassphrase, String.Empty),
                .OnlineRemotePath = If(source.OnlineRemotePath, String.Empty),
                .BackupStoragePath = If(source.BackupStoragePath, String.Empty)
            }
        End Function

        ''' <summary>
        ''' An actual id is required, and a blank expected id accepts any actual id. Otherwise the
        ''' comparison is trimmed and case-insensitive: ' AbC ' matches 'abc'.
        ''' </summary>
        Private Shared Function VaultIdMatchesExpected(expectedVaultId As String, actualVaultId As String) As Boolean
            If String.IsNullOrWhiteSpace(actualVaultId) Then Return False
            If String.IsNullOrWhiteSpace(expectedVaultId) Then Return True
            Return String.Equals(expectedVaultId.Trim(), actualVaultId.Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Shows a dash for a blank id in messages.
        ''' </summary>
        Private Shared Function DisplayVaultId(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "—"
            Return value.Trim()
        End Function

        ''' <summary>
        ''' Turns backslashes into slashes, adds a leading slash and removes trailing ones. Example:
        ''' 'data\vaults\' gives '/data/vaults', and blank gives '/'.
        ''' </summary>
        Private Shared Function NormalizeFtpRemoteFolder(value As String) As String
            Dim folder As String = If(value, String.Empty).Trim().Replace("\"c, "/"c)
            If String.IsNullOrWhiteSpace(folder) OrElse folder = "/" Then Return "/"
            If Not folder.StartsWith("/", StringComparison.Ordinal) Then folder = "/" & folder
            Return folder.TrimEnd("/"c)
        End Function

        ''' <summary>
        ''' Normalises the folder again, which leaves normalised input unchanged, and joins with
        ''' exactly one slash. Example: folder '/data' and name '/x.hpv' give '/data/x.hpv'.
        ''' </summary>
        Private Shared Function CombineFtpRemotePath(folder As String, name As String) As String
            Dim normalizedFolder As String = NormalizeFtpRemoteFolder(folder)
            Dim normalizedName As String = If(name, String.Empty).Trim().Trim("/"c)
            If normalizedFolder = "/" Then Return "/" & normalizedName
            Return normalizedFolder & "/" & normalizedName
        End Function

        Private Shared Function BuildFtpUri(storage As StorageSettings, remotePath As String) As Uri
            Dim segments = (If(remotePath, String.Empty)).Replace("\"c, "/"c).Split("/"c)
            Dim encoded As New List(Of String)()
            For Each segment In segments
                If segment.Length = 0 Then Continue For
                encoded.Add(Uri.EscapeDataString(segment))
            Next
            Dim uriPath As String = "/" & String.Join("/", encoded)
            Dim uriText As String = "ftp://" & storage.OnlineHost.Trim() & ":" & storage.OnlinePort.ToString(CultureInfo.InvariantCulture) & uriPath
            Return New Uri(uriText)
        End Function

        ''' <summary>
        ''' Unlike FTP, a blank folder means '.', the login directory, and relative folders stay
        ''' relative. Doubled slashes collapse, and trailing slashes are removed except for the
        ''' root. Example: 'home//vaults/' gives 'home/vaults'.
        ''' </summary>
        Private Shared Function NormalizeSftpRemoteFolder(value As String) As String
            Dim folder As String = If(value, String.Empty).Trim().Replace("\"c, "/"c)
            If String.IsNullOrWhiteSpace(folder) Then Return "."
            Do While folder.Contains("//")
                folder = folder.Replace("//", "/")
            Loop
            If folder <> "/" Then folder = folder.TrimEnd("/"c)
            Return folder
        End Function

        ''' <summary>
        ''' A '.' folder yields the bare file name, the root yields '/name', and any other folder
        ''' yields 'folder/name'.
        ''' </summary>
        Private Shared Function CombineSftpRemotePath(folder As String, name As String) As String
            Dim normalizedFolder As String = NormalizeSftpRemoteFolder(folder)
            Dim normalizedName As String = If(name, String.Empty).Trim().Trim("/"c)
            If normalizedFolder = "." Then Return normalizedName
            If normalizedFolder = "/" Then Return "/" & normalizedName
            Return normalizedFolder.TrimEnd("/"c) & "/" & normalizedName
        End Function

        ''' <summary>
        ''' Zeroes a buffer in place with CryptographicOperations.ZeroMemory, a call the compiler
        ''' will not optimise away; Nothing is ignored.
        ''' </summary>
        Private Shared Sub SecureZeroSafe(buffer As Byte())
            If buffer Is Nothing Then Return
            CryptographicOperations.ZeroMemory(buffer)
        End Sub

        ''' <summary>
        ''' Runs the preflight on the thread pool while holding a critical-operation scope for the
        ''' whole await; RunPreflight opens its own nested scope inside.
        ''' </summary>
        Public Shared Async Function RunPreflightAsync(Optional profileOnly As Boolean = False) As Task(Of ProfilePasswordChangePreflightResult)
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
                Return Await Task.Run(Function() RunPreflight(profileOnly))
            End Using
        End Function

        ''' <summary>
        ''' Clones the password before the background work and zeroes only the clone afterwards. The
        ''' caller's array keeps its contents and remains the caller's to clear.
        ''' </summary>
        Public Shared Async Function PreparePasswordChangeAsync(newPasswordBytes As Byte(),
                                                                Optional profileOnly As Boolean = False) As Task(Of ProfilePasswordChangePrepareResult)
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
                Dim workingPassword As Byte() = Nothing
                If newPasswordBytes IsNot Nothing Then workingPassword = CType(newPasswordBytes.Clone(), Byte())
                Return Await Task.Run(Function()
                                          Try
                                              Return PreparePasswordChange(workingPassword, profileOnly)
                                          Finally
                                              SecureZeroSafe(workingPassword)
                                          End Try
                                      End Function)
            End Using
        End Function

        ''' <summary>
        ''' Same cloning pattern as PreparePasswordChangeAsync. The prepared result is shared with
        ''' the background call, which changes it by setting commit flags on the candidates and
        ''' ProfileCommitted.
        ''' </summary>
        Public Shared Async Function CommitPreparedPasswordChangeAsync(prepared As ProfilePasswordChangePrepareResult,
                                                                       newPasswordBytes As Byte()) As Task(Of ProfilePasswordChangeCommitResult)
            Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
                Dim workingPassword As Byte() = Nothing
                If newPasswordBytes IsNot Nothing Then workingPassword = CType(newPasswordBytes.Clone(), Byte())
                Return Await Task.Run(Function()
                                          Try
                                              Return CommitPreparedPasswordChange(prepared, workingPassword)
                                          Finally
                                              SecureZeroSafe(workingPassword)
                                          End Try
                                      End Function)
            End Using
        End Function

    End Class
End Namespace
