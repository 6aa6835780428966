' Runs the online synchronisation of the URL vault for this control and handles its outcome.
' RunConfiguredOnlineSyncAsync checks its preconditions one after another: no sync already
' running, the profile key, the profile payload, the manual-sync gate, the storage setup, the
' online file name and the default file password. Only then does it set the running flag and pass
' control to ExecuteOnlineSyncAsync. That method calls the sync service and sends a vault-ID
' mismatch to HandleOnlineVaultIdMismatchAsync. On success it reloads the vault, and in every case
' it clears the running flag and starts a sync that was queued after a save. Secret byte arrays
' are zeroed in Finally blocks.
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class UrlView
    Inherits System.Windows.Controls.UserControl

#Region "URL Vault Online Sync Button"

    ''' <summary>
    ''' Passing True makes the run subject to the ShouldSyncManual gate, which other callers can
    ''' skip.
    ''' </summary>
    Private Async Sub btnManualOnlineSync_Click(sender As Object, e As RoutedEventArgs) Handles btnManualOnlineSync.Click
        Await RunConfiguredOnlineSyncAsync("Manuelle Online-Synchronisierung", True)
    End Sub

    Private Async Function RunConfiguredOnlineSyncAsync(statusPrefix As String, Optional isManualRequest As Boolean = False) As Task
        ' _isSyncRunning is set only after every check below has passed, so each early return
        ' leaves it False.
        If _isSyncRunning Then
            SetStatus("Online-Synchronisierung läuft bereits.")
            Return
        End If

        Dim masterPasswordBytes As Byte() = Nothing
        Dim defaultFilePasswordBytes As Byte() = Nothing
        Dim settings As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            masterPasswordBytes = SessionManager.GetRootSecretCopy()
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, masterPasswordBytes, settings, errorMessage) Then
                SetStatus(statusPrefix & " nicht ausgeführt: " & errorMessage)
                Return
            End If

            ' An incomplete payload ends the run silently, with no status message.
            If settings Is Nothing OrElse settings.Storage Is Nothing OrElse settings.Urls Is Nothing Then Return

            ' The preferences are applied even when a later check stops the sync.
            ApplyPreferences(settings.UrlPreferences)

            If isManualRequest Then
                Dim skipMessage As String = Nothing
                If Not ShouldSyncManual(skipMessage) Then
                    SetStatus(skipMessage)
                    Return
                End If
            End If

            ' The cloned settings, not settings.Storage itself, are checked and passed on to the
            ' sync.
            Dim storage = CloneStorageSettings(settings.Storage)
            If Not HasOnlineStorageConfigured(storage) Then
                SetStatus(statusPrefix & " nicht ausgeführt: Online-Speicher ist nicht vollständig eingerichtet.")
                Return
            End If

            Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(settings.Urls)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                SetStatus(statusPrefix & " nicht ausgeführt: Online-Dateiname fehlt.")
                Return
            End If

            ' The profile's default file password, not the root secret, is what
            ' ExecuteOnlineSyncAsync receives as its masterPasswordBytes.
            defaultFilePasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If defaultFilePasswordBytes Is Nothing OrElse defaultFilePasswordBytes.Length = 0 Then
                SetStatus(statusPrefix & " nicht ausgeführt: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            ' From here on, ExecuteOnlineSyncAsync's Finally block is responsible for resetting
            ' the flag and the action state.
            _isSyncRunning = True
            UpdateActionState()

            RememberSyncTarget(SessionManager.CurrentProfilePath, _vaultFilePath, onlineFileName)

            Await ExecuteOnlineSyncAsync(storage, onlineFileName, _vaultFilePath, defaultFilePasswordBytes, statusPrefix)
        Finally
            ' This block runs on every return path, including the early ones where the arrays may
            ' still be Nothing.
            SecureZeroSafe(masterPasswordBytes)
            SecureZeroSafe(defaultFilePasswordBytes)
        End Try
    End Function

    Private Async Function ExecuteOnlineSyncAsync(storage As StorageSettings, onlineFileName As String, localFilePath As String, masterPasswordBytes As Byte(), statusPrefix As String) As Task

        Try
            SetStatus(statusPrefix & " wird ausgeführt …")

            Dim result = Await UrlVaultOnlineSyncService.SyncOnlineVaultAsync(storage, onlineFileName, localFilePath, masterPasswordBytes)
            If result Is Nothing Then
                SetStatus(statusPrefix & " ohne Ergebnis beendet.")
                Return
            End If

            ' The mismatch is checked before Success, so a mismatch result always goes to the
            ' conflict dialog.
            If result.IsVaultIdMismatch Then
                Await HandleOnlineVaultIdMismatchAsync(result, storage, onlineFileName, localFilePath, masterPasswordBytes)
                Return
            End If

            If Not result.Success Then
                SetStatus(statusPrefix & " fehlgeschlagen: " & result.Message)
                Return
            End If

            ' These flags are cleared only after a successful sync, so a failure keeps the
            ' unsynced marker.
            _hasUnsyncedOnlineChanges = False
            _syncOnCloseAttempted = False

            ' The service's own message takes precedence. If it is blank, a manual run reports
            ' "Manuelle Online-Synchronisierung erfolgreich."
            ReloadVaultAfterOnlineSync(If(String.IsNullOrWhiteSpace(result.Message), statusPrefix & " erfolgreich.", result.Message))
        Catch ex As Exception
            ' Exceptions are reported as status text rather than rethrown, because the Async Sub
            ' click handler has no caller that could handle them.
            SetStatus(statusPrefix & " fehlgeschlagen: " & ex.Message)
        Finally
            SecureZeroSafe(masterPasswordBytes)
            ' Because this reset happens here, it also covers the mismatch path after the dialog
            ' has finished.
            _isSyncRunning = False
            UpdateActionState()

            ' A sync queued during the run is started only after _isSyncRunning has been cleared.
            If _pendingSyncAfterSave Then
                _pendingSyncAfterSave = False
                BeginOnlineSyncAfterSave()
            End If
        End Try
    End Function

    Private Async Function HandleOnlineVaultIdMismatchAsync(result As UrlVaultOnlineSyncResult, storage As StorageSettings, onlineFileName As String, localFilePath As String, masterPasswordBytes As Byte()) As Task
        ' If the user declines, nothing is adopted and no file is touched.
        Dim userConfirmed As Boolean = HeimdallDialogService.ShowVaultIdConflict(Window.GetWindow(Me), onlineFileName, result.LocalVaultId, result.OnlineVaultId)
        If Not userConfirmed Then
            SetStatus("Online-Synchronisierung abgebrochen: Die Tresor-IDs stimmen nicht überein. Keine Datei wurde verändert.")
            Return
        End If

        ' The password bytes are still intact at this point, because the caller zeroes them only
        ' after this awaited call returns.
        Dim adoptionResult = Await UrlVaultOnlineSyncService.AdoptOnlineVaultAsLocalAsync(storage, onlineFileName, localFilePath, masterPasswordBytes)
        If adoptionResult Is Nothing OrElse Not adoptionResult.Success Then
            SetStatus("Online-URL-Tresor konnte nicht lokal übernommen werden: " & If(adoptionResult?.Message, "Kein Ergebnis."))
            Return
        End If

        Dim profileIdError As String = Nothing
        Dim successMessage As String = "Online-URL-Tresor wurde lokal übernommen."
        ' Failing to update the profile's vault ID does not abort the adoption. It only changes
        ' the message shown before the reload.
        If Not UpdateProfileVaultIdAfterOnlineAdoption(adoptionResult.OnlineVaultId, profileIdError) Then
            successMessage = "Online-Tresor wurde lokal übernommen, aber die Tresor-ID im Profil konnte nicht aktualisiert werden: " & profileIdError
        End If

        If Not String.IsNullOrWhiteSpace(adoptionResult.LocalBackupPath) Then
            successMessage &= " Lokale Sicherung: " & adoptionResult.LocalBackupPath
        End If

        ReloadVaultAfterOnlineSync(successMessage)
    End Function

#End Region

#Region "URL Vault Cleanup DeleteHistory"

    ''' <summary>
    ''' Delegates entirely to CleanupDeleteHistoryAsync.
    ''' </summary>
    Private Async Sub btnCleanupDeleteHistory_Click(sender As Object, e As RoutedEventArgs) Handles btnCleanupDeleteHistory.Click
        Await CleanupDeleteHistoryAsync()
    End Sub

#End Region

End Class
