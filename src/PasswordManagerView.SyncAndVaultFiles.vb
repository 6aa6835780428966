' Decides whether the password vault file is pushed to online storage after a local save or when
' the view closes, and supplies the file-name, path and entry-loading helpers around that. Both
' sync entry points follow the same order. They copy the root secret, decrypt the profile from
' disk, and apply its preferences. They run the matching ShouldSync gate, clone and validate the
' storage settings, and resolve the local path and online name. Only then do they fetch the
' default file password and hand everything to the sync service. The view-level fields
' _isInitialOnlinePrepareRunning, _pendingOnlineSyncAfterSave, _syncOnCloseAttempted and
' _hasUnsyncedOnlineChanges coordinate the two paths. The _lastKnownSync fields hold the last
' validated target as a fallback at close. Every secret byte array is passed to SecureZeroSafe in
' a Finally block.
Imports System.ComponentModel
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Path = System.IO.Path

Partial Public Class PasswordManagerView
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' The checks run in a fixed order: preferences loaded, online storage enabled, then
    ''' SyncAfterSave. The first one that fails sets skipReason to a German status text and returns
    ''' False. On True, skipReason stays Nothing.
    ''' </summary>
    Private Function ShouldSyncOnlineAfterSave(ByRef skipReason As String) As Boolean

        skipReason = Nothing

        If _preferences Is Nothing Then

            skipReason = "Online-Synchronisierung nach dem Speichern nicht ausgeführt: " &
                         "Passwortmanager-Einstellungen konnten nicht geladen werden."

            Return False
        End If

        If Not _preferences.UseOnlineStorage Then

            skipReason = "Online-Synchronisierung nach dem Speichern nicht ausgeführt: " &
                         "Online-Speicher ist für den Passwortmanager deaktiviert."

            Return False
        End If

        If Not _preferences.SyncAfterSave Then

            skipReason = "Online-Synchronisierung nach dem Speichern ist deaktiviert."

            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Unlike the after-save and on-close gates, a manual sync ignores the SyncAfterSave and
    ''' SyncOnClose flags. It passes whenever preferences are loaded and online storage is enabled.
    ''' </summary>
    Private Function ShouldSyncOnlineManual(ByRef skipReason As String) As Boolean

        skipReason = Nothing

        If _preferences Is Nothing Then

            skipReason = "Manuelle Online-Synchronisierung nicht ausgeführt: " &
                         "Passwortmanager-Einstellungen konnten nicht geladen werden."

            Return False
        End If

        If Not _preferences.UseOnlineStorage Then

            skipReason = "Manuelle Online-Synchronisierung nicht ausgeführt: " &
                         "Online-Speicher ist für den Passwortmanager deaktiviert."

            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Adds two conditions to the shared checks: the SyncOnClose preference, and
    ''' _hasUnsyncedOnlineChanges. Closing with no local change since the last successful sync
    ''' therefore returns False. That flag is cleared only by a successful close-time sync in this
    ''' file.
    ''' </summary>
    Private Function ShouldSyncOnlineOnClose(ByRef skipReason As String) As Boolean

        skipReason = Nothing

        If _preferences Is Nothing Then

            skipReason = "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                         "Passwortmanager-Einstellungen konnten nicht geladen werden."

            Return False
        End If

        If Not _preferences.UseOnlineStorage Then

            skipReason = "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                         "Online-Speicher ist für den Passwortmanager deaktiviert."

            Return False
        End If

        If Not _preferences.SyncOnClose Then

            skipReason = "Online-Synchronisierung beim Schließen ist deaktiviert."

            Return False
        End If

        If Not _hasUnsyncedOnlineChanges Then

            skipReason = "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                         "Keine offenen lokalen Änderungen."

            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Each argument overwrites its cached field only when it is non-blank. A later call with a
    ''' blank value keeps the earlier target. GetBestKnownVaultFilePath and
    ''' GetBestKnownOnlineFileName read these cached values.
    ''' </summary>
    Private Sub RememberSyncTarget(profilePath As String,
                                   localVaultFilePath As String,
                                   onlineFileName As String)

        If Not String.IsNullOrWhiteSpace(profilePath) Then

            _lastKnownSyncProfilePath = profilePath
        End If

        If Not String.IsNullOrWhiteSpace(localVaultFilePath) Then

            _lastKnownSyncVaultFilePath = localVaultFilePath
        End If

        If Not String.IsNullOrWhiteSpace(onlineFileName) Then

            _lastKnownSyncOnlineFileName = onlineFileName
        End If
    End Sub


    ''' <summary>
    ''' The current _vaultFilePath wins. The remembered path is used only when the current one is
    ''' blank, and it is Nothing if no sync target was ever remembered.
    ''' </summary>
    Private Function GetBestKnownVaultFilePath() As String

        If Not String.IsNullOrWhiteSpace(_vaultFilePath) Then

            Return _vaultFilePath
        End If

        Return _lastKnownSyncVaultFilePath
    End Function


    ''' <summary>
    ''' The configured name already falls back from OnlineFileName to the local file names. The
    ''' remembered online name is used only when the settings yield nothing at all, for example when
    ''' settings is Nothing.
    ''' </summary>
    Private Function GetBestKnownOnlineFileName(settings As PasswordManagerSettingsPayload) As String

        Dim configuredOnlineFileName As String =
            GetConfiguredOnlineVaultFileName(settings)

        If Not String.IsNullOrWhiteSpace(configuredOnlineFileName) Then

            Return configuredOnlineFileName
        End If

        Return _lastKnownSyncOnlineFileName
    End Function


    ''' <summary>
    ''' The storage counts as usable only with a non-blank host and user name and a port from 1 to
    ''' 65535. The protocol is trimmed and upper-cased, so " sftp " counts as SFTP. SFTP accepts
    ''' either a password or a private key path. Every other protocol, including a blank one, needs
    ''' a password, so "FTP" on port 21 with an empty password gives False.
    ''' </summary>
    Private Shared Function HasOnlineStorageConfigured(storage As StorageSettings) As Boolean

        If storage Is Nothing Then

            Return False
        End If

        If String.IsNullOrWhiteSpace(storage.OnlineHost) Then

            Return False
        End If

        If String.IsNullOrWhiteSpace(storage.OnlineUserName) Then

            Return False
        End If

        ' Both 0 and 65536 fall outside the valid TCP port range and are rejected.
        If storage.OnlinePort <= 0 OrElse
           storage.OnlinePort > 65535 Then

            Return False
        End If

        Dim protocol As String =
            If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

        If protocol = "SFTP" Then

            Return Not String.IsNullOrWhiteSpace(storage.OnlinePassword) _
                OrElse Not String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath)
        End If

        Return Not String.IsNullOrWhiteSpace(storage.OnlinePassword)
    End Function


#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Runs after a local save. Rather than reusing in-memory settings, it reloads the profile from
    ''' disk with the root secret, so the gate and the storage settings reflect what is saved. All
    ''' early exits after the session check report a status beginning with "Lokal gespeichert", so
    ''' the user still sees that the local save succeeded.
    ''' </summary>
    Private Sub BeginOnlineSyncAfterSave()
#Enable Warning IDE1006 ' Naming Styles

        ' While a preparation is running, a second one would overlap. The request is recorded in
        ' _pendingOnlineSyncAfterSave instead of being dropped.
        If _isInitialOnlinePrepareRunning Then
            _pendingOnlineSyncAfterSave = True

            SetStatus(
                "Lokal gespeichert. Eine Online-Synchronisierung läuft bereits; die " &
                "Synchronisierung nach dem Speichern wurde vorgemerkt."
            )

            Return
        End If

        ' Returns without a status when there is no session, no profile path, or no vault file on
        ' disk yet, because there is nothing to upload.
        If Not SessionManager.IsLoggedIn OrElse
       String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) OrElse
       String.IsNullOrWhiteSpace(_vaultFilePath) OrElse
       Not IO.File.Exists(_vaultFilePath) Then

            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim defaultFilePassword As Byte() = Nothing
        Dim profile As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try

            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: Profil-Schlüssel ist nicht verfügbar."
                )

                Return
            End If

            ' On failure, errorMessage is filled through the ByRef argument and appended to the
            ' status text.
            If Not ProfileFileService.LoadPayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                profile,
                errorMessage) Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: " & errorMessage
                )

                Return
            End If

            If profile Is Nothing Then

                Return
            End If

            ' Applied before the gate check, because ShouldSyncOnlineAfterSave reads _preferences
            ' rather than the profile just loaded.
            ApplyPreferences(profile.PasswordManagerPreferences)

            Dim skipReason As String = Nothing

            If Not ShouldSyncOnlineAfterSave(skipReason) Then

                Return
            End If

            If profile.Storage Is Nothing OrElse
               profile.PasswordManager Is Nothing Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: Profil-Speichereinstellungen fehlen."
                )

                Return
            End If

            ' The clone gives the sync its own StorageSettings, with every Nothing string replaced
            ' by an empty one, so HasOnlineStorageConfigured and the upload never see Nothing
            ' strings.
            Dim storageSettings As StorageSettings =
                CloneStorageSettings(profile.Storage)

            If Not HasOnlineStorageConfigured(storageSettings) Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: Online-Speicher ist in den allgemeinen Einstellungen " &
                    "nicht vollständig eingerichtet."
                )

                Return
            End If

            Dim onlineVaultFileName As String =
                GetConfiguredOnlineVaultFileName(profile.PasswordManager)

            If String.IsNullOrWhiteSpace(onlineVaultFileName) Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: Online-Dateiname des Passworttresors fehlt."
                )

                Return
            End If

            ' The target is remembered only after every check above has passed. The close-time
            ' fallbacks therefore only ever receive a validated path and name.
            RememberSyncTarget(
                SessionManager.CurrentProfilePath,
                _vaultFilePath,
                onlineVaultFileName
            )

            defaultFilePassword = SessionManager.GetDefaultFilePasswordBytes()

            If defaultFilePassword Is Nothing OrElse
               defaultFilePassword.Length = 0 Then

                SetStatus(
                    "Lokal gespeichert. Online-Synchronisierung nach dem Speichern nicht " &
                    "ausgeführt: Profil-Standardpasswort ist nicht verfügbar."
                )

                Return
            End If

            ' Set before the preparation starts. A save during the run takes the pending branch,
            ' and SyncOnlineOnCloseIfRequired refuses to run. This method never clears the flag,
            ' so resetting it falls to the code that completes the preparation.
            _isInitialOnlinePrepareRunning = True
            UpdateSaveStateVisual()

            SetStatus("Lokal gespeichert. Online-Synchronisierung wird ausgeführt …")

            Dim localVaultFilePath As String =
                _vaultFilePath

            Dim savedDefaultFilePassword As Byte() =
                defaultFilePassword

            ' Ownership of the password array moves to savedDefaultFilePassword. Without clearing
            ' the local variable, the Finally block would zero the same array that the preparation
            ' still needs.
            defaultFilePassword = Nothing

            PrepareInitialOnlineVaultAsync(
                storageSettings,
                onlineVaultFileName,
                localVaultFilePath,
                savedDefaultFilePassword
            )

        Catch ex As Exception

            SetStatus(
                "Lokal gespeichert. Online-Synchronisierung konnte nicht gestartet werden: " &
                ex.Message
            )

        Finally

            ' Runs on every exit, including the early Returns. A password already handed over is
            ' not touched, because its local variable was set to Nothing.
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(defaultFilePassword)

        End Try
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Performs a blocking sync when the view closes. GetAwaiter().GetResult() waits on the calling
    ''' thread until the upload finishes. Early returns before _syncOnCloseAttempted is set leave
    ''' the flag False, so a later call may still try. Once the upload has been attempted, further
    ''' calls return at once, even after a failure.
    ''' </summary>
    Public Sub SyncOnlineOnCloseIfRequired(reasonText As String)
#Enable Warning IDE1006 ' Naming Styles

        If _syncOnCloseAttempted Then

            Return
        End If

        ' Refuses instead of waiting, because an after-save preparation is still in progress and
        ' the two would work on the same files.
        If _isInitialOnlinePrepareRunning Then

            SetStatus(
                "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                "Es läuft bereits eine Online-Synchronisierung."
            )

            Return
        End If

        If Not SessionManager.IsLoggedIn OrElse
           String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim defaultFilePassword As Byte() = Nothing
        Dim profile As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try

            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Profil-Schlüssel ist nicht verfügbar."
                )

                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(
            SessionManager.CurrentProfilePath,
            rootSecret,
            profile,
            errorMessage) Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    errorMessage
                )

                Return
            End If

            If profile Is Nothing Then

                Return
            End If

            ' Applied before the gate, because ShouldSyncOnlineOnClose reads _preferences.
            ApplyPreferences(profile.PasswordManagerPreferences)

            Dim skipReason As String = Nothing

            If Not ShouldSyncOnlineOnClose(skipReason) Then

                Return
            End If

            If profile.Storage Is Nothing OrElse
           profile.PasswordManager Is Nothing Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Profil-Speichereinstellungen fehlen."
                )

                Return
            End If

            Dim storageSettings As StorageSettings =
                CloneStorageSettings(profile.Storage)

            If Not HasOnlineStorageConfigured(storageSettings) Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Online-Speicher ist in den allgemeinen Einstellungen nicht vollständig eingerichtet."
                )

                Return
            End If

            ' Falls back to the path remembered by the last after-save sync when _vaultFilePath is
            ' blank. The file must also still exist on disk.
            Dim localVaultFilePath As String =
                GetBestKnownVaultFilePath()

            If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse
               Not IO.File.Exists(localVaultFilePath) Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Lokale Passwortdatei fehlt."
                )

                Return
            End If

            ' Uses the name from the freshly loaded profile first. The remembered name is used
            ' only if that yields nothing.
            Dim onlineVaultFileName As String =
                GetBestKnownOnlineFileName(profile.PasswordManager)

            If String.IsNullOrWhiteSpace(onlineVaultFileName) Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Online-Dateiname des Passworttresors fehlt."
                )

                Return
            End If

            defaultFilePassword = SessionManager.GetDefaultFilePasswordBytes()

            If defaultFilePassword Is Nothing OrElse
               defaultFilePassword.Length = 0 Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen nicht ausgeführt: " &
                    "Profil-Standardpasswort ist nicht verfügbar."
                )

                Return
            End If

            ' Set after all prechecks but before the network call. An exception or failure during
            ' the upload still counts as the one attempt.
            _syncOnCloseAttempted = True

            SetStatus("Online-Synchronisierung beim Schließen wird ausgeführt …")

            Dim result As PasswordVaultOnlineSyncResult =
                PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(
                    storageSettings,
                    onlineVaultFileName,
                    localVaultFilePath,
                    defaultFilePassword
                ).GetAwaiter().GetResult()

            ' A Nothing result is reported separately. _hasUnsyncedOnlineChanges is left unchanged
            ' in that case.
            If result Is Nothing Then

                SetStatus(
                    "Online-Synchronisierung beim Schließen ohne Ergebnis beendet."
                )

                Return
            End If

            ' Only a successful sync clears _hasUnsyncedOnlineChanges. After a failure the flag
            ' stays True, so the local changes still count as unsynced.
            If result.Success Then

                _hasUnsyncedOnlineChanges = False

                SetStatus(
                    If(
                        String.IsNullOrWhiteSpace(result.Message),
                        "Online-Synchronisierung beim Schließen erfolgreich.",
                        result.Message
                    )
                )

            Else

                SetStatus(
                "Online-Synchronisierung beim Schließen fehlgeschlagen: " &
                result.Message
            )

            End If

        Catch ex As Exception

            SetStatus(
            "Online-Synchronisierung beim Schließen fehlgeschlagen: " &
            ex.Message
        )

        Finally

            SecureZeroSafe(rootSecret)
            SecureZeroSafe(defaultFilePassword)

        End Try
    End Sub


    ''' <summary>
    ''' Does a read-modify-write on the encrypted profile file. It loads with the root secret,
    ''' creates the PasswordManager section if it is missing, stores the trimmed id, and saves with
    ''' the same secret. _vaultId and the display change only after the save succeeds, so memory
    ''' never holds an id the file lacks. On any failure it returns False, with failureReason set by
    ''' the service or taken from the exception message.
    ''' </summary>
    Private Function UpdateProfileVaultIdAfterOnlineAdoption(newVaultId As String,
                                                             ByRef failureReason As String) As Boolean

        failureReason = Nothing

        ' A blank id is rejected before any file access. Otherwise "  " would be trimmed and
        ' stored as an empty VaultId.
        If String.IsNullOrWhiteSpace(newVaultId) Then

            failureReason = "Online-VaultId fehlt."

            Return False
        End If

        If Not SessionManager.IsLoggedIn OrElse
           String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            failureReason = "Keine aktive Sitzung."

            Return False
        End If

        Dim rootSecret As Byte() = Nothing

        Try

            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then

                failureReason = "Profil-Schlüssel ist nicht verfügbar."

                Return False
            End If

            Dim profilePayload As ProfilePayload = Nothing

            If Not ProfileFileService.LoadPayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                profilePayload,
                failureReason) Then

                Return False
            End If

            If profilePayload Is Nothing Then

                failureReason = "Profil-Payload fehlt."

                Return False
            End If

            ' Older profiles may lack this section. It is created here so that setting VaultId
            ' cannot fail on a Nothing object.
            If profilePayload.PasswordManager Is Nothing Then

                profilePayload.PasswordManager =
                    New PasswordManagerSettingsPayload()
            End If

            profilePayload.PasswordManager.VaultId =
                newVaultId.Trim()

            If Not ProfileFileService.SavePayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                profilePayload,
                failureReason) Then

                Return False
            End If

#Disable Warning BC42016 ' Implizite Konvertierung von "String?" in "String".
            _vaultId = newVaultId.Trim()
#Enable Warning BC42016 ' Implizite Konvertierung von "String?" in "String".

            UpdateVaultIdDisplay()

            Return True

        Catch ex As Exception

            failureReason = ex.Message

            Return False

        Finally

            SecureZeroSafe(rootSecret)

        End Try
    End Function

    ''' <summary>
    ''' Raises _suppressInitialOnlinePrepare for exactly the duration of LoadVaultFromActiveProfile
    ''' and resets it in Finally, even if loading throws. The status is set after the load, so it
    ''' replaces whatever the load reported.
    ''' </summary>
    Private Sub ReloadVaultAfterOnlineSync(statusMessage As String)

        Try
            _suppressInitialOnlinePrepare = True

            LoadVaultFromActiveProfile()

            SetStatus(statusMessage)

        Finally
            _suppressInitialOnlinePrepare = False

        End Try
    End Sub


    ''' <summary>
    ''' A Nothing source gives a default StorageSettings. Otherwise every string field is copied
    ''' with Nothing mapped to an empty string. OnlinePort is copied unchanged, so an invalid port
    ''' is still rejected later by HasOnlineStorageConfigured.
    ''' </summary>
    Private Shared Function CloneStorageSettings(source As StorageSettings) As StorageSettings

        If source Is Nothing Then

            Return New StorageSettings()
        End If

        Return New StorageSettings With {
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
    ''' The details text includes only the parts that are non-blank. Trim removes the trailing line
    ''' break left by AppendLine. With neither part present, the dialog receives an empty details
    ''' string.
    ''' </summary>
    Private Sub ShowVaultOpenErrorDialog(failureReason As String)

        Dim details As New StringBuilder()

        If Not String.IsNullOrWhiteSpace(_vaultFilePath) Then
            details.AppendLine("Passwortdatei: " & _vaultFilePath)
        End If

        If Not String.IsNullOrWhiteSpace(failureReason) Then
            details.AppendLine("Technischer Hinweis: " & failureReason)
        End If

        HeimdallDialogService.ShowError(
        "Passwortdatei konnte nicht geöffnet werden",
        "Die ausgewählte Passwortmanager-Datei konnte mit dem Profil-Standardpasswort nicht geöffnet werden. " &
        "Das Passwort ist falsch oder die Datei wurde verändert.",
        details.ToString().Trim()
    )
    End Sub

    ''' <summary>
    ''' Names are tried in priority order: LocalFileName, then the file-name part of LocalFilePath,
    ''' then OnlineFileName. Each is normalized, and the first non-blank result wins. An empty
    ''' string means none of them was usable.
    ''' </summary>
    Private Shared Function GetConfiguredVaultFileName(settings As PasswordManagerSettingsPayload) As String

        If settings Is Nothing Then
            Return String.Empty
        End If

        Dim vaultFileName As String =
            NormalizeVaultFileName(settings.LocalFileName)

        If Not String.IsNullOrWhiteSpace(vaultFileName) Then
            Return vaultFileName
        End If

        vaultFileName = NormalizeVaultFileName(settings.LocalFilePath)

        If Not String.IsNullOrWhiteSpace(vaultFileName) Then
            Return vaultFileName
        End If

        Return NormalizeVaultFileName(settings.OnlineFileName)
    End Function

    ''' <summary>
    ''' Gives OnlineFileName priority and otherwise uses the local-name chain. That chain ends with
    ''' OnlineFileName again, so the result is empty only when all three fields are blank.
    ''' </summary>
    Private Shared Function GetConfiguredOnlineVaultFileName(settings As PasswordManagerSettingsPayload) As String

        If settings Is Nothing Then
            Return String.Empty
        End If

        Dim onlineVaultFileName As String =
            NormalizeVaultFileName(settings.OnlineFileName)

        If Not String.IsNullOrWhiteSpace(onlineVaultFileName) Then
            Return onlineVaultFileName
        End If

        Return GetConfiguredVaultFileName(settings)
    End Function

    ''' <summary>
    ''' Keeps only the file-name part and ensures a .hpv extension, compared case-insensitively.
    ''' Examples: " C:\data\vault " gives "vault.hpv", "vault.HPV" stays unchanged, and "vault.txt"
    ''' becomes "vault.txt.hpv". After the first append, the second check already sees ".hpv" and
    ''' adds nothing more.
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String

        Dim fileName As String =
            Path.GetFileName(If(value, String.Empty).Trim())

        If String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(Path.GetExtension(fileName)) Then
            fileName &= ".hpv"
        End If

        If Not String.Equals(Path.GetExtension(fileName), ".hpv", StringComparison.OrdinalIgnoreCase) Then
            fileName &= ".hpv"
        End If

        Return fileName
    End Function

    ''' <summary>
    ''' Combines the trimmed folder with the normalized name: "C:\Vaults" and "main" give
    ''' "C:\Vaults\main.hpv". GetFullPath resolves a relative folder against the current directory.
    ''' The result is empty if either part is blank.
    ''' </summary>
    Private Shared Function ResolveVaultFilePath(localStoragePath As String, vaultFileName As String) As String

        Dim baseFolder As String = If(localStoragePath, String.Empty).Trim()
        Dim fileName As String = NormalizeVaultFileName(vaultFileName)

        If String.IsNullOrWhiteSpace(baseFolder) OrElse String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        Return Path.GetFullPath(Path.Combine(baseFolder, fileName))
    End Function

    ''' <summary>
    ''' Rebuilds _entries and _tombstones from _currentVault. The sensitive data of the old entries
    ''' is cleared first. If _currentVault or its lists are Nothing, the collections end up empty,
    ''' and the view, editor and list status are still refreshed.
    ''' </summary>
    Private Sub LoadEntriesFromCurrentVault()

        ClearAllEntrySensitiveData()
        _entries.Clear()
        _tombstones.Clear()

        If _currentVault IsNot Nothing AndAlso
       _currentVault.Tombstones IsNot Nothing Then

            ' Tombstones are cloned, so _tombstones never shares objects with the vault payload. A
            ' clone that comes back as Nothing is skipped.
            For Each tombstone In _currentVault.Tombstones

                Dim clonedTombstone As VaultItemTombstonePayload =
                CloneTombstone(tombstone)

                If clonedTombstone IsNot Nothing Then

                    _tombstones.Add(clonedTombstone)
                End If
            Next
        End If

        If _currentVault IsNot Nothing AndAlso _currentVault.Entries IsNot Nothing Then
            Try

                For Each entryPayload In _currentVault.Entries

                    If entryPayload Is Nothing Then Continue For

                    Dim entry As PasswordManagerEntry = ConvertFromPayload(entryPayload)
                    _entries.Add(entry)
                Next
            Finally
                ' Runs even if ConvertFromPayload throws. The vault's decrypted entry payloads are
                ' wiped and replaced by an empty list, so the entries remain only in _entries. The
                ' tombstones are written back as fresh clones, so the vault and _tombstones stay
                ' independent. After an exception, _entries keeps only the entries converted so
                ' far, and the refresh calls below do not run.
                PasswordVaultFileService.ClearSensitiveData(_currentVault)
                _currentVault.Entries = New List(Of VaultItemPayload)()

                _currentVault.Tombstones =
                _tombstones.
                Select(Function(tombstone) CloneTombstone(tombstone)).
                ToList()

            End Try
        End If

        RefreshEntryView()
        ClearEditor()
        UpdateListStatus()
    End Sub

End Class
