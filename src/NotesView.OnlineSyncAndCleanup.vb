' Runs the notes vault's online synchronisation and its delete-history (tombstone) cleanup for
' this control. Each path reads the profile's root secret and default file password from
' SessionManager and loads the profile payload to get storage settings and the online file name.
' It then passes the work to the sync or maintenance service and, on success, reloads the vault
' through ReloadVaultAfterOnlineSync. The fields _isSyncRunning, _hasUnsyncedOnlineChanges,
' _syncOnCloseAttempted and _pendingSyncAfterSave are shared with the rest of the class and track
' whether a sync is in progress and whether local changes still await upload. Secret byte arrays
' are handed to SecureZeroSafe in Finally blocks, so early returns and exceptions also reach the
' wipe.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class NotesView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Manual requests pass True, so the extra ShouldSyncManual decision runs before any online
    ''' work starts.
    ''' </summary>
    Private Async Sub btnManualOnlineSync_Click(sender As Object, e As RoutedEventArgs)
        Await RunConfiguredOnlineSyncAsync("Manuelle Online-Synchronisierung", True)
    End Sub

    ''' <summary>
    ''' Checks everything the sync needs and only then marks a sync as running. Each missing piece
    ''' ends with a status text built from statusPrefix, e.g. "Manuelle Online-Synchronisierung
    ''' nicht ausgeführt: Online-Dateiname fehlt.". The running flag is set here but cleared by
    ''' ExecuteOnlineSyncAsync.
    ''' </summary>
    Private Async Function RunConfiguredOnlineSyncAsync(statusPrefix As String, Optional isManualRequest As Boolean = False) As Task
        ' A second request while one is in flight is refused, not queued. No secret has been
        ' fetched yet, so nothing needs wiping.
        If _isSyncRunning Then
            SetStatus("Online-Synchronisierung läuft bereits.")
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim masterPasswordBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim loadError As String = Nothing

        Try
            ' The root secret is only used to decrypt the profile payload. Finally wipes it
            ' whichever way the method exits.
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, loadError) Then
                SetStatus(statusPrefix & " nicht ausgeführt: " & loadError)
                Return
            End If

            ' Unlike the other checks, a payload without storage or notes settings ends the
            ' attempt silently, with no status text.
            If payload Is Nothing OrElse payload.Storage Is Nothing OrElse payload.Notes Is Nothing Then
                Return
            End If

            ' Preferences from the freshly loaded profile are applied on every run, including runs
            ' that stop at the checks below.
            ApplyPreferences(payload.NotesPreferences)

            If isManualRequest Then
                Dim decisionMessage As String = Nothing
                ' Only manual requests pass through this check. When it declines, its own message
                ' replaces the prefixed status text.
                If Not ShouldSyncManual(decisionMessage) Then
                    SetStatus(decisionMessage)
                    Return
                End If
            End If

            ' The sync works on a cloned StorageSettings, not on the payload's own object.
            Dim storage As StorageSettings = CloneStorageSettings(payload.Storage)
            If Not HasOnlineStorageConfigured(storage) Then
                SetStatus(statusPrefix & " nicht ausgeführt: Online-Speicher ist nicht vollständig eingerichtet.")
                Return
            End If

            Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(payload.Notes)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                SetStatus(statusPrefix & " nicht ausgeführt: Online-Dateiname fehlt.")
                Return
            End If

            ' This is the password the sync service receives. This method's Finally and
            ' ExecuteOnlineSyncAsync's Finally both wipe the same array reference.
            masterPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            ' The flag is set only after every check has passed, so the early returns above leave
            ' it False. UpdateActionState then refreshes the controls to reflect the running sync.
            _isSyncRunning = True
            UpdateActionState()
            ' The target is recorded before the sync runs, so it is stored even if the sync later
            ' fails.
            RememberSyncTarget(SessionManager.CurrentProfilePath, _vaultFilePath, onlineFileName)

            Await ExecuteOnlineSyncAsync(
                storage,
                onlineFileName,
                _vaultFilePath,
                masterPasswordBytes,
                statusPrefix)
        Finally
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(masterPasswordBytes)
        End Try
    End Function

    ''' <summary>
    ''' Performs the sync and maps its result to one of four outcomes: no result, vault ID mismatch,
    ''' failure or success. The Finally block always releases the running flag and wipes the
    ''' password, whichever outcome or exception occurred.
    ''' </summary>
    Private Async Function ExecuteOnlineSyncAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localFilePath As String,
        masterPasswordBytes As Byte(),
        statusPrefix As String) As Task

        Try
            SetStatus(statusPrefix & " wird ausgeführt …")
            Dim result As NotesVaultOnlineSyncResult = Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(
                storage,
                onlineFileName,
                localFilePath,
                masterPasswordBytes)

            If result Is Nothing Then
                SetStatus(statusPrefix & " ohne Ergebnis beendet.")
                Return
            End If

            ' A mismatch takes precedence over the Success check, so the user gets the conflict
            ' dialog rather than a plain failure message. The password array is still intact here
            ' because Finally runs only after the awaited handler returns.
            If result.IsVaultIdMismatch Then
                Await HandleOnlineVaultIdMismatchAsync(
                    result,
                    storage,
                    onlineFileName,
                    localFilePath,
                    masterPasswordBytes)
                Return
            End If

            If Not result.Success Then
                SetStatus(statusPrefix & " fehlgeschlagen: " & result.Message)
                Return
            End If

            ' Success clears the pending-upload marker and allows sync on close to be tried again.
            ' If the service returned a non-blank message, it replaces the generic success text.
            _hasUnsyncedOnlineChanges = False
            _syncOnCloseAttempted = False
            ReloadVaultAfterOnlineSync(If(String.IsNullOrWhiteSpace(result.Message), statusPrefix & " erfolgreich.", result.Message))
        Catch ex As Exception
            ' Exceptions from the service are shown in the status line instead of escaping to the
            ' Async Sub caller.
            SetStatus(statusPrefix & " fehlgeschlagen: " & ex.Message)
        Finally
            SecureZeroSafe(masterPasswordBytes)
            ' The flag is cleared before any deferred request starts. If that request reached
            ' RunConfiguredOnlineSyncAsync with the flag still set, it would be refused.
            _isSyncRunning = False
            UpdateActionState()

            ' A save that happened during this sync is honoured here exactly once, because the
            ' request flag is reset before the sync starts.
            If _pendingSyncAfterSave Then
                _pendingSyncAfterSave = False
                BeginOnlineSyncAfterSave()
            End If
        End Try
    End Function

    ''' <summary>
    ''' After a vault ID mismatch, asks the user whether to replace the local vault with the online
    ''' one. Declining leaves both files untouched. After adoption the profile's vault ID is set to
    ''' the online ID. If that update fails, the adoption is not undone; the failure only changes
    ''' the status text, which also names the local backup path when the service returns one.
    ''' </summary>
    Private Async Function HandleOnlineVaultIdMismatchAsync(
        result As NotesVaultOnlineSyncResult,
        storage As StorageSettings,
        onlineFileName As String,
        localFilePath As String,
        masterPasswordBytes As Byte()) As Task

        If Not HeimdallDialogService.ShowVaultIdConflict(Window.GetWindow(Me), onlineFileName, result.LocalVaultId, result.OnlineVaultId) Then
            SetStatus("Online-Synchronisierung abgebrochen: Die Tresor-IDs stimmen nicht überein. Keine Datei wurde verändert.")
            Return
        End If

        Dim adoptResult As NotesVaultOnlineSyncResult = Await NotesVaultOnlineSyncService.AdoptOnlineVaultAsLocalAsync(
            storage,
            onlineFileName,
            localFilePath,
            masterPasswordBytes)

        If adoptResult Is Nothing OrElse Not adoptResult.Success Then
            ' For a null result, adoptResult?.Message yields Nothing, so the If falls back to
            ' "Kein Ergebnis.".
            SetStatus("Online-Notiztresor konnte nicht lokal übernommen werden: " & If(adoptResult?.Message, "Kein Ergebnis."))
            Return
        End If

        Dim errorMessage As String = Nothing
        Dim statusMessage As String = "Online-Notiztresor wurde lokal übernommen."
        If Not UpdateProfileVaultIdAfterOnlineAdoption(adoptResult.OnlineVaultId, errorMessage) Then
            statusMessage = "Online-Tresor wurde lokal übernommen, aber die Tresor-ID im Profil konnte nicht aktualisiert werden: " & errorMessage
        End If

        If Not String.IsNullOrWhiteSpace(adoptResult.LocalBackupPath) Then
            statusMessage &= " Lokale Sicherung: " & adoptResult.LocalBackupPath
        End If

        ' The vault is reloaded even when the profile ID update failed, because the local file was
        ' already replaced.
        ReloadVaultAfterOnlineSync(statusMessage)
    End Function

    Private Async Sub btnCleanupDeleteHistory_Click(sender As Object, e As RoutedEventArgs)
        Await CleanupDeleteHistoryAsync()
    End Sub

    ''' <summary>
    ''' Chooses the cleanup path from the loaded preferences. With UseOnlineStorage on, the local
    ''' and online copies are cleaned together; otherwise only the local file is touched.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryAsync() As Task
        If Not _isReady OrElse _currentVault Is Nothing Then
            SetStatus("Kein geladener Notiztresor für die Bereinigung vorhanden.")
            Return
        End If

        ' An empty tombstone list needs no work and is reported in a dialog rather than in the
        ' status line.
        If _tombstones.Count = 0 Then
            HeimdallDialogService.ShowInformation("Löschhistorie bereinigen", "Die Löschhistorie ist bereits leer.", Nothing, 0)
            Return
        End If

        ' Null preferences count as offline and take the local-only path.
        If _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage Then
            Await CleanupDeleteHistoryWithOnlineAsync()
            Return
        End If

        Await CleanupDeleteHistoryLocalOnlyAsync()
    End Function


    ''' <summary>
    ''' Confirms with the user, then asks the maintenance service to remove tombstones from the
    ''' local vault file only.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryLocalOnlyAsync() As Task
        ' Both the default and the cancel result are No, so pressing Enter or closing the dialog
        ' never starts the cleanup. The count uses the invariant culture, e.g. three tombstones
        ' give "enthält 3 gelöschte Notizen".
        Dim dialogOptions As New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie bereinigen",
            .Message = "Die Löschhistorie enthält " & _tombstones.Count.ToString(CultureInfo.InvariantCulture) & " gelöschte Notizen." & Environment.NewLine & Environment.NewLine &
                "Diese Bereinigung betrifft nur die lokale Tresordatei, weil Online-Synchronisierung für diesen Notiztresor nicht aktiv ist." & Environment.NewLine & Environment.NewLine &
                "Vor der Bereinigung wird automatisch eine Sicherung der lokalen Vault-Datei erstellt.",
            .Details = "Alte Kopien dieser Tresordatei, die vor der Bereinigung erstellt wurden, sollten nicht mehr automatisch als Synchronisierungsgrundlage verwendet werden.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Löschhistorie bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620,
            .MaxDialogWidth = 840
        }

        Dim dialogResult As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)
        ' A null response is treated like "Nichts ändern".
        If dialogResult Is Nothing OrElse dialogResult.Result <> HeimdallDialogResult.Yes Then
            SetStatus("Löschhistorie-Bereinigung abgebrochen. Keine Datei wurde verändert.")
            Return
        End If

        Dim defaultPasswordBytes As Byte() = Nothing

        Try
            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            SetStatus("Löschhistorie wird lokal bereinigt …")
            ' The password is fetched only after confirmation, so a cancelled dialog never loads
            ' it.
            Dim maintenanceResult As NotesVaultMaintenanceResult = Await NotesVaultMaintenanceService.CleanupLocalTombstonesAsync(_vaultFilePath, defaultPasswordBytes)
            If maintenanceResult Is Nothing Then
                SetStatus("Löschhistorie-Bereinigung ohne Ergebnis beendet.")
                Return
            End If

            If Not maintenanceResult.Success Then
                SetStatus("Löschhistorie konnte nicht bereinigt werden: " & maintenanceResult.Message)
                Return
            End If

            ' The local file now differs from any online copy, so it is marked as having unsynced
            ' changes, and sync on close may be tried again.
            _hasUnsyncedOnlineChanges = True
            _syncOnCloseAttempted = False

            ' The maintenance message becomes the status text after the reload.
            ReloadVaultAfterOnlineSync(maintenanceResult.Message)
        Catch ex As Exception
            SetStatus("Löschhistorie konnte nicht bereinigt werden: " & ex.Message)
        Finally
            SecureZeroSafe(defaultPasswordBytes)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same confirmation as the local path, but the profile must supply a complete online
    ''' configuration, because the service reconciles local and online state and then cleans both.
    ''' If online storage is incomplete, the user gets a warning dialog in addition to the status
    ''' text, and nothing is changed.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryWithOnlineAsync() As Task
        Dim dialogOptions As New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie bereinigen",
            .Message = "Die Löschhistorie enthält " & _tombstones.Count.ToString(CultureInfo.InvariantCulture) & " gelöschte Notizen." & Environment.NewLine & Environment.NewLine &
                "Da Online-Synchronisierung für diesen Notiztresor aktiv ist, wird die Bereinigung nur durchgeführt, wenn der Online-Speicher erreichbar ist." & Environment.NewLine & Environment.NewLine &
                "Vor der Bereinigung wird automatisch eine Sicherung der lokalen Vault-Datei erstellt.",
            .Details = "Heimdall synchronisiert zuerst den lokalen und den Online-Stand im RAM. Danach wird die Löschhistorie lokal und online gemeinsam bereinigt.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Löschhistorie bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620,
            .MaxDialogWidth = 840
        }

        Dim dialogResult As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)
        If dialogResult Is Nothing OrElse dialogResult.Result <> HeimdallDialogResult.Yes Then
            SetStatus("Löschhistorie-Bereinigung abgebrochen. Keine Datei wurde verändert.")
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim defaultPasswordBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim payloadError As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            ' The payload is loaded afresh instead of relying on _preferences, because the storage
            ' settings and the online file name come from the profile.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, payloadError) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: " & payloadError)
                Return
            End If

            ' Storage supplies the connection and Notes supplies the online file
            ' name. Both are required.
            If payload Is Nothing OrElse payload.Storage Is Nothing OrElse payload.Notes Is Nothing Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Speichereinstellungen fehlen.")
                Return
            End If

            Dim storage As StorageSettings = CloneStorageSettings(payload.Storage)

            ' Here an incomplete configuration also triggers a warning dialog, because the user
            ' explicitly asked for a change that cannot be made safely offline.
            If Not HasOnlineStorageConfigured(storage) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Online-Speicher ist nicht vollständig eingerichtet.")

                HeimdallDialogService.ShowWarning(
                    "Online-Speicher nicht erreichbar",
                    "Die Löschhistorie kann derzeit nicht bereinigt werden, weil der Online-Speicher nicht vollständig eingerichtet oder erreichbar ist." & Environment.NewLine & Environment.NewLine &
                    "Damit gelöschte Einträge nicht durch alte Tresorkopien wiederhergestellt werden, muss die Bereinigung bei aktiver Online-Synchronisierung lokal und online gemeinsam erfolgen.",
                    Nothing)

                Return
            End If

            Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(payload.Notes)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Online-Dateiname fehlt.")
                Return
            End If

            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            SetStatus("Löschhistorie wird lokal und online bereinigt …")
            ' The running flag makes RunConfiguredOnlineSyncAsync refuse to start a parallel sync
            ' while the cleanup works on the same files.
            _isSyncRunning = True
            UpdateActionState()

            Dim maintenanceResult As NotesVaultMaintenanceResult = Await NotesVaultOnlineSyncService.CleanupTombstonesOnlineAsync(
                storage,
                onlineFileName,
                _vaultFilePath,
                defaultPasswordBytes)

            If maintenanceResult Is Nothing Then
                SetStatus("Löschhistorie-Bereinigung ohne Ergebnis beendet.")
                Return
            End If

            If Not maintenanceResult.Success Then
                SetStatus("Löschhistorie konnte nicht bereinigt werden: " & maintenanceResult.Message)
                Return
            End If

            ' Both copies are cleaned in one step, so nothing is left to upload, and the target is
            ' remembered as it is for a normal sync.
            _hasUnsyncedOnlineChanges = False
            RememberSyncTarget(SessionManager.CurrentProfilePath, _vaultFilePath, onlineFileName)

            ReloadVaultAfterOnlineSync(maintenanceResult.Message)
        Catch ex As Exception
            SetStatus("Löschhistorie konnte nicht bereinigt werden: " & ex.Message)
        Finally
            ' Finally clears the running flag on every exit, including the early returns that
            ' happen before the flag was set, and then wipes both secrets.
            _isSyncRunning = False
            UpdateActionState()
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(defaultPasswordBytes)
        End Try
    End Function

End Class
