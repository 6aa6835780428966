' Runs the online synchronisation of the local password vault file for the password manager view,
' and saves the chosen area filter as the start filter. A manual sync click goes to
' RunManualOnlineSyncAsync, which loads the profile with a copy of the root secret and checks the
' settings. It then passes cloned storage settings, the online file name and the default file
' password bytes to PrepareInitialOnlineVaultAsync. That method calls the sync service, and on a
' vault ID mismatch it asks the user, through HandleOnlineVaultIdMismatchAsync, whether to adopt
' the online vault. The shared flags _isInitialOnlinePrepareRunning and
' _pendingOnlineSyncAfterSave keep syncs from overlapping: the caller sets the running flag before
' awaiting, and the prepare method clears it and starts any deferred sync.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerView
    Inherits UserControl

    ''' <summary>
    ''' This method owns masterPasswordBytes and zeroes them in its Finally on every path, so
    ''' callers must not use that array after awaiting it.
    ''' </summary>
    Private Async Function PrepareInitialOnlineVaultAsync(storage As StorageSettings, onlineFileName As String, localVaultFilePath As String, masterPasswordBytes As Byte()) As Task
        Try
            Dim result = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)
            If result Is Nothing Then
                SetStatus("Online-Synchronisierung ohne Ergebnis beendet.")
                Return
            End If

            If result.Success Then
                ' A successful sync clears both flags, so the view no longer counts the vault as
                ' having unsynced online changes.
                _hasUnsyncedOnlineChanges = False
                _syncOnCloseAttempted = False
                If result.Created Then
                    SetStatus("Online-Tresor wurde initial erstellt: " & result.RemoteDisplayPath)
                Else
                    SetStatus(result.Message)
                End If

                ' The vault is reloaded only when the service reports that the local file was
                ' changed, so the in-memory vault matches the file on disk.
                If result.LocalChanged Then
                    ReloadVaultAfterOnlineSync(result.Message)
                End If
                Return
            End If

            If result.IsVaultIdMismatch Then
                ' The password bytes are still intact here because this method's Finally, which
                ' zeroes them, runs only after the awaited handler finishes.
                Await HandleOnlineVaultIdMismatchAsync(result, storage, onlineFileName, localVaultFilePath, masterPasswordBytes)
                Return
            End If

            SetStatus("Online-Synchronisierung fehlgeschlagen: " & result.Message)
        Catch ex As Exception
            SetStatus("Online-Synchronisierung fehlgeschlagen: " & ex.Message)
        Finally
            ' The Finally order matters. The secret is wiped and the running flag is cleared
            ' before the deferred sync starts, so that sync is not blocked by the flag. The
            ' pending flag is reset first so that one deferred request triggers one follow-up
            ' sync.
            SecureZeroSafe(masterPasswordBytes)
            _isInitialOnlinePrepareRunning = False
            UpdateSaveStateVisual()

            If _pendingOnlineSyncAfterSave Then
                _pendingOnlineSyncAfterSave = False
                BeginOnlineSyncAfterSave()
            End If
        End Try
    End Function

    Private Async Function HandleOnlineVaultIdMismatchAsync(result As PasswordVaultOnlineSyncResult, storage As StorageSettings, onlineFileName As String, localVaultFilePath As String, masterPasswordBytes As Byte()) As Task
        If result Is Nothing Then
            Return
        End If

        ' Nothing is changed unless the user agrees to adopt the online vault. Declining leaves
        ' both the local and online files untouched.
        Dim shouldAdopt = HeimdallDialogService.ShowVaultIdConflict(Window.GetWindow(Me), onlineFileName, result.LocalVaultId, result.OnlineVaultId)
        If Not shouldAdopt Then
            SetStatus("Online-Synchronisierung abgebrochen: Die Tresor-IDs stimmen nicht überein. Keine Datei wurde verändert.")
            Return
        End If

        Try
            SetStatus("Online-Tresor wird als lokale Arbeitsdatei eingebunden …")
            Dim adoptResult = Await PasswordVaultOnlineSyncService.AdoptOnlineVaultAsLocalAsync(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)
            If adoptResult Is Nothing Then
                SetStatus("Online-Tresor konnte nicht lokal eingebunden werden: Kein Ergebnis.")
                Return
            End If

            If Not adoptResult.Success Then
                SetStatus("Online-Tresor konnte nicht lokal eingebunden werden: " & adoptResult.Message)
                Return
            End If

            Dim profileError = String.Empty
            ' Adoption has already replaced the local working file at this point. The view
            ' therefore still reloads when the profile's vault ID could not be updated, and only
            ' the message differs.
            If Not UpdateProfileVaultIdAfterOnlineAdoption(adoptResult.OnlineVaultId, profileError) Then
                SetStatus("Online-Tresor wurde lokal eingebunden, aber die Tresor-ID im Profil konnte nicht aktualisiert werden: " & profileError)
                ReloadVaultAfterOnlineSync("Online-Tresor wurde lokal eingebunden. Die Tresor-ID im Profil konnte nicht aktualisiert werden.")
                Return
            End If

            Dim statusMessage = "Online-Tresor wurde lokal eingebunden."
            ' The backup path is appended only when the service returned one.
            If Not String.IsNullOrWhiteSpace(adoptResult.LocalBackupPath) Then
                statusMessage &= " Lokale Sicherung: " & adoptResult.LocalBackupPath
            End If

            ReloadVaultAfterOnlineSync(statusMessage)
        Catch ex As Exception
            SetStatus("Online-Tresor konnte nicht lokal eingebunden werden: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The new filter is applied to the in-memory settings and the list at once, then saved. If the
    ''' save fails, the filter reverts to _persistedAreaFilterId, the last value known to be in the
    ''' file.
    ''' </summary>
    Private Async Sub cmbAreaFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' This guard makes the handler ignore selection changes the code itself makes, such as the
        ' revert below, so a revert does not trigger another save.
        If _isLoadingStructureControls OrElse _currentVault Is Nothing Then
            Return
        End If

        Me.cmbAreaFilter.IsDropDownOpen = False
        Dim selectedFilterId = GetSelectedAreaFilterId()
        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New PasswordVaultSettingsPayload()
        End If

        _currentVault.Settings.PreferredAreaFilterId = selectedFilterId
        RefreshEntryView()
        UpdateListStatus()
        If String.IsNullOrWhiteSpace(selectedFilterId) Then
            SetStatus("Filter Alle wird angewendet.")
        Else
            SetStatus("Bereichsfilter wird angewendet.")
        End If

        ' Yielding at background priority lets the refreshed list and status text render before
        ' the synchronous save runs.
        Await System.Windows.Threading.Dispatcher.Yield(DispatcherPriority.Background)

        Dim saveError As String = Nothing
        If Not SaveVaultFile(saveError) Then
            _currentVault.Settings.PreferredAreaFilterId = _persistedAreaFilterId
            ' The guard flag is set while the combo box is reset, so that change does not re-enter
            ' this handler. The Finally makes sure the flag is cleared even if the reset throws.
            _isLoadingStructureControls = True
            Try
                SelectAreaFilter(_persistedAreaFilterId)
            Finally
                _isLoadingStructureControls = False
            End Try
            RefreshEntryView()
            UpdateListStatus()
            SetStatus("Bereichsfilter konnte nicht gespeichert werden: " & saveError)
        Else
            ' The persisted ID is updated only after a successful save, so it always matches what
            ' the file holds.
            _persistedAreaFilterId = selectedFilterId
            If String.IsNullOrWhiteSpace(selectedFilterId) Then
                SetStatus("Startfilter auf Alle gesetzt.")
            Else
                SetStatus("Bereichsfilter als Startfilter gespeichert.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Async Sub event handler only awaits the task-returning method, which reports its own
    ''' errors through SetStatus.
    ''' </summary>
    Private Async Sub btnManualOnlineSync_Click(sender As Object, e As RoutedEventArgs)
        Await RunManualOnlineSyncAsync()
    End Sub

    Private Async Function RunManualOnlineSyncAsync() As Task
        If Not _isReady OrElse _currentVault Is Nothing Then
            SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Kein geladener Passworttresor.")
            Return
        End If

        ' A sync that is still running, whether manual or started elsewhere, blocks a new manual
        ' sync.
        If _isInitialOnlinePrepareRunning Then
            SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Es läuft bereits eine Online-Synchronisierung.")
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not File.Exists(_vaultFilePath) Then
            SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Lokale Tresordatei fehlt.")
            Return
        End If

        Dim rootSecretCopy As Byte() = Nothing
        Dim filePasswordBytes As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing
        Dim loadError As String = Nothing

        Try
            ' A copy of the root secret is taken so it can be zeroed in the Finally without
            ' affecting the session.
            rootSecretCopy = SessionManager.GetRootSecretCopy()
            If rootSecretCopy Is Nothing OrElse rootSecretCopy.Length = 0 Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretCopy, profilePayload, loadError) Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: " & loadError)
                Return
            End If

            If profilePayload Is Nothing Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Profileinstellungen konnten nicht geladen werden.")
                Return
            End If

            ' The preferences from the freshly loaded profile are applied before the manual-sync
            ' check runs.
            ApplyPreferences(profilePayload.PasswordManagerPreferences)

            Dim skipReason As String = Nothing
            If Not ShouldSyncOnlineManual(skipReason) Then
                SetStatus(skipReason)
                Return
            End If

            If profilePayload.Storage Is Nothing OrElse profilePayload.PasswordManager Is Nothing Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Profil-Speichereinstellungen fehlen.")
                Return
            End If

            ' The storage settings are cloned, so the async sync works on its own object rather
            ' than on the loaded profile payload.
            Dim storage = CloneStorageSettings(profilePayload.Storage)

            If Not HasOnlineStorageConfigured(storage) Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Online-Speicher ist in den allgemeinen Einstellungen nicht vollständig eingerichtet.")
                Return
            End If

            Dim onlineFileName = GetBestKnownOnlineFileName(profilePayload.PasswordManager)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Online-Dateiname des Passworttresors fehlt.")
                Return
            End If

            filePasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If filePasswordBytes Is Nothing OrElse filePasswordBytes.Length = 0 Then
                SetStatus("Manuelle Online-Synchronisierung nicht ausgeführt: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            ' The running flag is set just before the handoff. PrepareInitialOnlineVaultAsync
            ' clears it in its own Finally.
            _isInitialOnlinePrepareRunning = True
            UpdateSaveStateVisual()
            SetStatus("Manuelle Online-Synchronisierung wird ausgeführt …")
            Await PrepareInitialOnlineVaultAsync(storage, onlineFileName, _vaultFilePath, filePasswordBytes)
            ' Ownership of the password bytes passed to the prepare method, which has already
            ' zeroed them. Dropping the reference keeps this method's Finally from wiping the
            ' array a second time.
            filePasswordBytes = Nothing
        Catch ex As Exception
            SetStatus("Manuelle Online-Synchronisierung fehlgeschlagen: " & ex.Message)
            ' The running flag is reset here in case an exception escapes after the flag was set
            ' at the start of the sync.
            _isInitialOnlinePrepareRunning = False
            UpdateSaveStateVisual()
        Finally
            SecureZeroSafe(rootSecretCopy)
            SecureZeroSafe(filePasswordBytes)
        End Try
    End Function

    Private Async Sub btnCleanupDeleteHistory_Click(sender As Object, e As RoutedEventArgs)
        Await CleanupDeleteHistoryAsync()
    End Sub

End Class
