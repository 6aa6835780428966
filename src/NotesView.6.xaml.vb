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

    Private Async Sub btnManualOnlineSync_Click(sender As Object, e As RoutedEventArgs)
        Await RunConfiguredOnlineSyncAsync("Manuelle Online-Synchronisierung", True)
    End Sub

    Private Async Function RunConfiguredOnlineSyncAsync(statusPrefix As String, Optional isManualRequest As Boolean = False) As Task
        If _isSyncRunning Then
            SetStatus("Online-Synchronisierung läuft bereits.")
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim masterPasswordBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim loadError As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, loadError) Then
                SetStatus(statusPrefix & " nicht ausgeführt: " & loadError)
                Return
            End If

            ' An incomplete payload ends the sync without a status message and before the running
            ' flag is set.
            If payload Is Nothing OrElse payload.Storage Is Nothing OrElse payload.Notes Is Nothing Then
                Return
            End If

            ApplyPreferences(payload.NotesPreferences)

            If isManualRequest Then
                Dim decisionMessage As String = Nothing
                If Not ShouldSyncManual(decisionMessage) Then
                    SetStatus(decisionMessage)
                    Return
                End If
            End If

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

            masterPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            ' The running flag is set only after every precondition has passed, so the early
            ' returns above never leave it stuck. It is cleared only in the Finally of
            ' ExecuteOnlineSyncAsync.
            _isSyncRunning = True
            UpdateActionState()
            ' The target is recorded before the sync starts, so it is stored even if the sync
            ' fails.
            RememberSyncTarget(SessionManager.CurrentProfilePath, _vaultFilePath, onlineFileName)

            Await ExecuteOnlineSyncAsync(
                storage,
                onlineFileName,
                _vaultFilePath,
                masterPasswordBytes,
                statusPrefix)
        Finally
            ' The password array is also wiped in ExecuteOnlineSyncAsync. Both paths wipe it
            ' whether the sync succeeds, fails or returns early.
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(masterPasswordBytes)
        End Try
    End Function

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

            ' A vault ID mismatch is handled before the Success check. That path never clears the
            ' unsynced-changes flags, because the result is not a completed sync.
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

            ' These flags are cleared only after a successful sync, so a failed or cancelled run
            ' keeps the vault marked as unsynced.
            _hasUnsyncedOnlineChanges = False
            _syncOnCloseAttempted = False
            ReloadVaultAfterOnlineSync(If(String.IsNullOrWhiteSpace(result.Message), statusPrefix & " erfolgreich.", result.Message))
        Catch ex As Exception
            SetStatus(statusPrefix & " fehlgeschlagen: " & ex.Message)
        Finally
            SecureZeroSafe(masterPasswordBytes)
            _isSyncRunning = False
            UpdateActionState()

            ' This check runs after the running flag is reset, so a sync queued during a save
            ' starts with the flag already cleared.
            If _pendingSyncAfterSave Then
                _pendingSyncAfterSave = False
                BeginOnlineSyncAfterSave()
            End If
        End Try
    End Function

    Private Async Function HandleOnlineVaultIdMismatchAsync(
        result As NotesVaultOnlineSyncResult,
        storage As StorageSettings,
        onlineFileName As String,
        localFilePath As String,
        masterPasswordBytes As Byte()) As Task

        ' If the user declines the dialog, neither the local nor the online vault is touched.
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
            SetStatus("Online-Notiztresor konnte nicht lokal übernommen werden: " & If(adoptResult?.Message, "Kein Ergebnis."))
            Return
        End If

        Dim errorMessage As String = Nothing
        ' A failed profile update does not stop the reload, because the local vault file has
        ' already been replaced by the online copy.
        If Not UpdateProfileVaultIdAfterOnlineAdoption(adoptResult.OnlineVaultId, errorMessage) Then
            SetStatus("Online-Tresor wurde lokal übernommen, aber die Tresor-ID im Profil konnte nicht aktualisiert werden: " & errorMessage)
        End If

        Dim statusMessage As String = "Online-Notiztresor wurde lokal übernommen."
        If Not String.IsNullOrWhiteSpace(adoptResult.LocalBackupPath) Then
            statusMessage &= " Lokale Sicherung: " & adoptResult.LocalBackupPath
        End If

        ReloadVaultAfterOnlineSync(statusMessage)
    End Function

    Private Async Sub btnCleanupDeleteHistory_Click(sender As Object, e As RoutedEventArgs)
        Await CleanupDeleteHistoryAsync()
    End Sub

    Private Async Function CleanupDeleteHistoryAsync() As Task
        If Not _isReady OrElse _currentVault Is Nothing Then
            SetStatus("Kein geladener Notiztresor für die Bereinigung vorhanden.")
            Return
        End If

        ' With an empty delete history, the user gets a notice and neither the vault nor the
        ' online copy is touched.
        If _tombstones.Count = 0 Then
            HeimdallDialogService.ShowInformation("Löschhistorie bereinigen", "Die Löschhistorie ist bereits leer.", Nothing, 0)
            Return
        End If

        ' If no preferences are loaded, this falls back to local-only cleanup. The online copy is
        ' cleaned only when online storage is enabled.
        If _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage Then
            Await CleanupDeleteHistoryWithOnlineAsync()
            Return
        End If

        Await CleanupDeleteHistoryLocalOnlyAsync()
    End Function

End Class
