' Persists the password vault, converts entries between the editor model and the saved payload
' form, and handles the entry list: search filter, selection, new, save, duplicate, delete and
' undo. Each change is made first in the in-memory _entries and _tombstones lists, and
' SaveVaultFile then writes them to _vaultFilePath. On success, SaveVaultFile makes an optional
' backup copy and starts an online sync. On failure, callers pass the reason to
' RestorePersistedVaultAfterFailure, which calls LoadVaultFromActiveProfile before reporting the
' message. The editor flags _isLoadingEditor and _isRestoringEntrySelection keep programmatic list
' selection from re-entering the selection handler.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerView
    Inherits UserControl

#Region "DateiFelder und Referenzen"

#End Region 'Dateifelder und Referenzen

#Region "Vault und Model speichern"

    ''' <summary>
    ''' Callers have already changed _entries or _tombstones before a failed save. This hands
    ''' recovery to LoadVaultFromActiveProfile and then shows the message, so the status text is set
    ''' after the reload has run.
    ''' </summary>
    Private Sub RestorePersistedVaultAfterFailure(message As String)
        LoadVaultFromActiveProfile()
        SetStatus(message)
    End Sub

    ''' <summary>
    ''' Writes the whole vault and returns True on success; on False, failureReason holds a
    ''' displayable message. The three checks below return before _isSavingVault is set, so they
    ''' never touch the save-state visual.
    ''' </summary>
    Private Function SaveVaultFile(ByRef failureReason As String) As Boolean
        failureReason = Nothing
        If Not SessionManager.IsLoggedIn Then
            failureReason = "Keine aktive Anmeldung."
            Return False
        End If

        If _currentVault Is Nothing Then
            failureReason = "Die Passwortmanager-Datei ist nicht geladen."
            Return False
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) Then
            failureReason = "Der Pfad der Passwortmanager-Datei fehlt."
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payloadToSave As PasswordVaultPayload = Nothing

        ' From here on every exit, including the Returns inside Try and any exception, passes
        ' through Finally, which resets this flag and refreshes the visual.
        _isSavingVault = True
        UpdateSaveStateVisual()

        Try
            ' The Finally block zeroes this array, so the method treats the returned bytes as its
            ' own buffer.
            rootSecret = SessionManager.GetDefaultFilePasswordBytes()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                failureReason = "Profil-Standardpasswort ist nicht verfügbar."
                Return False
            End If

            ' An empty vault id is filled from _vaultId if present, otherwise from a fresh GUID in
            ' "D" form (36 characters with hyphens). After this the field and the vault always
            ' agree.
            If String.IsNullOrWhiteSpace(_currentVault.VaultId) Then
                _currentVault.VaultId = If(String.IsNullOrWhiteSpace(_vaultId), Guid.NewGuid().ToString("D"), _vaultId)
            End If
            _vaultId = _currentVault.VaultId
            UpdateVaultIdDisplay()

            ' The Finally block passes the payload to ClearSensitiveData. For that reason it is
            ' built only from clones and from entry byte copies made in ConvertToPayload, never
            ' from references into the live model.
            Dim newPayload As New PasswordVaultPayload()

            newPayload.PayloadType = "HeimdallPasswordVault"
            newPayload.PayloadVersion = 5
            newPayload.VaultId = _currentVault.VaultId
            ' Revision and the timestamps are copied unchanged; this method does not advance them.
            newPayload.Revision = _currentVault.Revision
            newPayload.CreatedAtUtc = _currentVault.CreatedAtUtc
            newPayload.UpdatedAtUtc = _currentVault.UpdatedAtUtc
            newPayload.CleanupGeneration = _currentVault.CleanupGeneration
            newPayload.LastCleanupUtc = _currentVault.LastCleanupUtc
            newPayload.Areas = _currentVault.Areas.Select(Function(area As VaultAreaDefinition) CloneArea(area)).ToList()
            newPayload.Categories = _currentVault.Categories.Select(Function(category As VaultCategoryDefinition) CloneCategory(category)).ToList()
            newPayload.Settings = CloneVaultSettings(_currentVault.Settings)
            newPayload.Entries = _entries.Select(Function(entry As PasswordManagerEntry) ConvertToPayload(entry)).ToList()
            newPayload.Tombstones = _tombstones.Select(Function(tombstone As VaultItemTombstonePayload) CloneTombstone(tombstone)).ToList()
            payloadToSave = newPayload

            ' The service fills failureReason itself on failure, so the message is passed through
            ' as is.
            If Not PasswordVaultFileService.SaveVaultWithPassword(_vaultFilePath, rootSecret, payloadToSave, failureReason) Then
                Return False
            End If

            ' Only after a successful write are the saved values copied back into _currentVault.
            ' The lists are cloned again because payloadToSave is cleared in Finally right after.
            ' Entries are not copied back; _entries stays the live source.
            _currentVault.PayloadType = payloadToSave.PayloadType
            _currentVault.PayloadVersion = payloadToSave.PayloadVersion
            _currentVault.VaultId = payloadToSave.VaultId
            _currentVault.Revision = payloadToSave.Revision
            _currentVault.CreatedAtUtc = payloadToSave.CreatedAtUtc
            _currentVault.UpdatedAtUtc = payloadToSave.UpdatedAtUtc
            _currentVault.CleanupGeneration = payloadToSave.CleanupGeneration
            _currentVault.LastCleanupUtc = payloadToSave.LastCleanupUtc
            _currentVault.Areas = payloadToSave.Areas.Select(Function(area As VaultAreaDefinition) CloneArea(area)).ToList()
            _currentVault.Categories = payloadToSave.Categories.Select(Function(category As VaultCategoryDefinition) CloneCategory(category)).ToList()
            _currentVault.Settings = CloneVaultSettings(payloadToSave.Settings)
            _currentVault.Tombstones = payloadToSave.Tombstones.Select(Function(tombstone As VaultItemTombstonePayload) CloneTombstone(tombstone)).ToList()

            ' Rebuilds the working tombstone list from the saved copy, so both lists hold separate
            ' but equal objects after every save.
            _tombstones.Clear()
            _tombstones.AddRange(_currentVault.Tombstones.Select(Function(tombstone As VaultItemTombstonePayload) CloneTombstone(tombstone)))

            _lastVaultSaveLocal = DateTime.Now
            ' Marks the vault as changed for online sync and resets the close-time sync attempt,
            ' so a later close tries to sync again.
            _hasUnsyncedOnlineChanges = True
            _syncOnCloseAttempted = False

            ' Backup problems only set a status message and never turn a successful save into a
            ' failure.
            TryCreateBackupCopyAfterLocalSave()
            BeginOnlineSyncAfterSave()

            Return True

        Catch ex As Exception
            failureReason = ex.Message
            Return False

        Finally
            PasswordVaultFileService.ClearSensitiveData(payloadToSave)
            SecureZeroSafe(rootSecret)
            _isSavingVault = False
            UpdateSaveStateVisual()
        End Try
    End Function


    ''' <summary>
    ''' Copies the freshly written vault file into the profile's backup folder, but only when backup
    ''' storage is enabled in the preferences. Every failure is reported through SetStatus only, and
    ''' the copy source is the file on disk, not the in-memory vault.
    ''' </summary>
    Private Sub TryCreateBackupCopyAfterLocalSave()
        If _preferences Is Nothing OrElse Not _preferences.UseBackupStorage Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not File.Exists(_vaultFilePath) Then
            SetStatus("Backup nicht erstellt: Lokale Tresordatei fehlt.")
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim storageProfilePayload As ProfilePayload = Nothing
        Dim profileLoadFailureReason As String = Nothing

        Try
            ' The root secret is zeroed in Finally on every path, including the early Returns.
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("Backup nicht erstellt: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            ' The backup folder is read from the decrypted profile on each call, not from a cached
            ' value, so a folder changed in the profile takes effect at the next save.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, storageProfilePayload, profileLoadFailureReason) Then
                SetStatus("Backup nicht erstellt: " & profileLoadFailureReason)
                Return
            End If

            Dim backupStoragePath As String = String.Empty
            If storageProfilePayload IsNot Nothing AndAlso storageProfilePayload.Storage IsNot Nothing Then
                ' A null path becomes an empty string before Trim, so a missing setting reaches
                ' the whitespace check below instead of throwing.
                backupStoragePath = If(storageProfilePayload.Storage.BackupStoragePath, String.Empty).Trim()
            End If

            If String.IsNullOrWhiteSpace(backupStoragePath) Then
                SetStatus("Backup nicht erstellt: Backup-Speicher ist nicht eingerichtet.")
                Return
            End If

            ' CreateDirectory does nothing if the folder exists, so the copy does not fail on a
            ' first-time path.
            Directory.CreateDirectory(backupStoragePath)

            Dim baseName As String = Path.GetFileNameWithoutExtension(_vaultFilePath)
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "Vault"
            End If

            ' The name is the base name, an underscore, an 8-digit date, an underscore and a
            ' 9-digit time with milliseconds, then ".hpv". For a base name "Vault" this gives
            ' "Vault_" followed by those digits and ".hpv", so repeated saves produce separate
            ' files.
            Dim backupFileName As String = baseName & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmssfff") & ".hpv"
            Dim backupFilePath As String = Path.Combine(backupStoragePath, backupFileName)
            ' Overwrite is False, so a name clash within the same millisecond throws; the Catch
            ' reports it as a status message.
            File.Copy(_vaultFilePath, backupFilePath, False)

        Catch ex As Exception
            SetStatus("Backup konnte nicht erstellt werden: " & ex.Message)
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

#End Region 'Vault und Model speichern

    ''' <summary>
    ''' Builds an editor entry from a stored item. An unparsable Id gets a new GUID, so that entry
    ''' no longer matches its stored id on the next save.
    ''' </summary>
    Private Function ConvertFromPayload(item As VaultItemPayload) As PasswordManagerEntry
        Dim entryId As Guid
        If Not Guid.TryParse(item.Id, entryId) Then
            entryId = Guid.NewGuid()
        End If

        Dim createdAt As DateTime = item.CreatedAtUtc
        ' An unset date compares equal to Nothing (DateTime.MinValue), so it is replaced with the
        ' current UTC time. An unset update time then falls back to the creation time.
        If createdAt = Nothing Then
            createdAt = DateTime.UtcNow
        End If

        Dim updatedAt As DateTime = item.UpdatedAtUtc
        If updatedAt = Nothing Then
            updatedAt = createdAt
        End If

        Dim area = FindAreaById(item.AreaId)
        Dim category = FindCategoryById(item.CategoryId)
        ' A category is only kept if it belongs to the entry's area. Example: item AreaId "a1"
        ' with a category whose AreaId is "a2" drops the category, and IsCategoryMissing becomes
        ' True because CategoryId is not empty.
        If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, item.AreaId, StringComparison.OrdinalIgnoreCase) Then
            category = Nothing
        End If
        ' Display names prefer the live area or category. Otherwise the name snapshot saved by
        ' ConvertToPayload is used, and "Nicht zugeordnet" is used when an area has neither.
        Dim areaName = If(area IsNot Nothing, area.Name, If(String.IsNullOrWhiteSpace(item.AreaNameSnapshot), "Nicht zugeordnet", item.AreaNameSnapshot))
        Dim categoryName = If(category IsNot Nothing, category.Name, If(item.CategoryNameSnapshot, String.Empty))

        Dim entry As New PasswordManagerEntry With {
            .Id = entryId,
            .AreaId = If(item.AreaId, String.Empty),
            .Scope = areaName,
            .IsAreaMissing = area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.AreaId),
            .CategoryId = If(item.CategoryId, String.Empty),
            .Category = categoryName,
            .IsCategoryMissing = category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.CategoryId),
            .Title = If(item.Title, String.Empty),
            .UserName = If(item.UserName, String.Empty),
            .Email = If(item.Email, String.Empty),
            .Url = If(item.Url, String.Empty),
            .Notes = If(item.Notes, String.Empty),
            .CreatedAtUtc = createdAt,
            .UpdatedAtUtc = updatedAt
        }

        entry.SetPasswordBytes(item.SecretUtf8)
        entry.SetPinBytes(item.PinUtf8)
        entry.SetTotpSecretBytes(item.TotpSecretUtf8)
        entry.SetRecoveryCodesBytes(item.RecoveryCodesUtf8)

        Return entry
    End Function

    ''' <summary>
    ''' Turns an entry into its stored form. Scope and Category are written as name snapshots so the
    ''' display names survive even after the area or category is removed. Secrets are taken through
    ''' the Get...BytesCopy methods so the payload holds its own arrays.
    ''' </summary>
    Private Shared Function ConvertToPayload(entry As PasswordManagerEntry) As VaultItemPayload
        Return New VaultItemPayload() With {
            .Id = entry.Id.ToString("D"),
            .ItemType = PasswordVaultItemType,
            .AreaId = If(entry.AreaId, String.Empty),
            .AreaNameSnapshot = If(entry.Scope, String.Empty),
            .CategoryId = If(entry.CategoryId, String.Empty),
            .CategoryNameSnapshot = If(entry.Category, String.Empty),
            .Title = If(entry.Title, String.Empty),
            .UserName = If(entry.UserName, String.Empty),
            .Email = If(entry.Email, String.Empty),
            .Url = If(entry.Url, String.Empty),
            .SecretUtf8 = entry.GetPasswordBytesCopy(),
            .PinUtf8 = entry.GetPinBytesCopy(),
            .TotpSecretUtf8 = entry.GetTotpSecretBytesCopy(),
            .RecoveryCodesUtf8 = entry.GetRecoveryCodesBytesCopy(),
            .Notes = If(entry.Notes, String.Empty),
            .CreatedAtUtc = entry.CreatedAtUtc,
            .UpdatedAtUtc = entry.UpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' Callers zero buffers in Finally blocks where the buffer may still be Nothing because an
    ''' early step failed; this guard makes that call harmless.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then
            Return
        End If

        CryptographicOperations.ZeroMemory(buffer)
    End Sub

#Region "Suche und Statusanzeigen"


    ''' <summary>
    ''' Decides whether one item shows in the list. The selected area filter is checked first; an
    ''' empty filter lets every area through. Then an empty search passes everything, and otherwise
    ''' the item is kept if any of seven text fields contains the query, ignoring case. Example: "
    ''' Mail " becomes "mail" and matches a title "Webmail Login".
    ''' </summary>
    Private Function FilterPasswordEntries(item As Object) As Boolean
        Dim entry = TryCast(item, PasswordManagerEntry)
        If entry Is Nothing Then Return False

        Dim selectedAreaFilter = GetSelectedAreaFilterId()
        If Not String.IsNullOrWhiteSpace(selectedAreaFilter) AndAlso
           Not String.Equals(entry.AreaId, selectedAreaFilter, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim query As String = If(txtSearch Is Nothing, String.Empty, txtSearch.Text).Trim()
        If String.IsNullOrWhiteSpace(query) Then Return True

        query = query.ToLowerInvariant()
        Return ContainsSearchText(entry.Title, query) OrElse
               ContainsSearchText(entry.Scope, query) OrElse
               ContainsSearchText(entry.Category, query) OrElse
               ContainsSearchText(entry.UserName, query) OrElse
               ContainsSearchText(entry.Email, query) OrElse
               ContainsSearchText(entry.Url, query) OrElse
               ContainsSearchText(entry.Notes, query)
    End Function

    ''' <summary>
    ''' Expects the query already lowercased by the caller; only the value is lowercased here. Empty
    ''' fields never match.
    ''' </summary>
    Private Shared Function ContainsSearchText(value As String, query As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Return value.ToLowerInvariant().Contains(query)
    End Function

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        RefreshEntryView()
        UpdateListStatus()
    End Sub

    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs)
        txtSearch.Text = String.Empty
        SetStatus("Suche geleert.")
    End Sub

    Private Sub lstPasswordEntries_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Programmatic selection changes set these flags, so the handler ignores them instead of
        ' prompting again.
        If _isLoadingEditor OrElse _isRestoringEntrySelection Then Return

        Dim selectedEntry = TryCast(lstPasswordEntries.SelectedItem, PasswordManagerEntry)
        If selectedEntry Is Nothing Then Return
        If ReferenceEquals(selectedEntry, _currentEntry) Then Return

        ' If the user keeps the pending edits, the list selection is put back on _currentEntry
        ' under the restore flag, so the handler returns at once and the editor is untouched.
        If Not TryResolvePendingEditorChanges("einen anderen Eintrag öffnen") Then
            _isRestoringEntrySelection = True
            Try
                lstPasswordEntries.SelectedItem = _currentEntry
            Finally
                _isRestoringEntrySelection = False
            End Try
            Return
        End If

        LoadEditor(selectedEntry)
        SetStatus("Eintrag geladen.")
    End Sub

    ''' <summary>
    ''' Counts by enumerating the view, so the number reflects the active area and search filter.
    ''' For example: "3 von 10 Einträgen angezeigt."
    ''' </summary>
    Private Sub UpdateListStatus()
        If txtListStatus Is Nothing Then Return

        Dim visibleCount As Integer = 0
        If _entriesView IsNot Nothing Then
            For Each item In _entriesView
                visibleCount += 1
            Next
        End If

        txtListStatus.Text = visibleCount.ToString() & " von " & _entries.Count.ToString() & " Einträgen angezeigt."
    End Sub

    Private Sub RefreshEntryView()
        If _entriesView IsNot Nothing Then
            _entriesView.Refresh()
        End If
    End Sub

    Private Sub btnNewEntry_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("einen neuen Eintrag anlegen") Then
            Return
        End If

        ClearEditor()
        txtTitle.Focus()
        SetStatus("Neuer Eintrag vorbereitet.")
    End Sub

    Private Sub btnSaveEntry_Click(sender As Object, e As RoutedEventArgs)
        SaveCurrentEntry()
    End Sub

    Private Sub btnClearEditor_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("den Editor leeren") Then
            Return
        End If

        ClearEditor()
        SetStatus("Eingabefelder geleert.")
    End Sub

    Private Sub btnDeleteEntry_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("den Eintrag löschen") Then
            Return
        End If

        DeleteCurrentEntry()
    End Sub

    Private Sub btnDuplicateEntry_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("den Eintrag duplizieren") Then
            Return
        End If

        If _currentEntry Is Nothing Then
            SetStatus("Kein Eintrag zum Duplizieren ausgewählt.")
            Return
        End If

        ' The copy gets a marked title and fresh timestamps. It is added to _entries before
        ' saving, so the save writes it out along with the rest.
        Dim duplicatedEntry = _currentEntry.Clone()
        duplicatedEntry.Title = MakeCopyTitle(duplicatedEntry.Title)
        duplicatedEntry.CreatedAtUtc = DateTime.UtcNow
        duplicatedEntry.UpdatedAtUtc = DateTime.UtcNow

        _entries.Add(duplicatedEntry)

        Dim failureReason As String = Nothing
        If Not SaveVaultFile(failureReason) Then
            RestorePersistedVaultAfterFailure("Eintrag konnte nicht dupliziert werden: " & failureReason)
            Return
        End If

        ' List refresh and selection happen only after a successful save, so a failed duplicate
        ' never shows as selected.
        RefreshEntryView()

        lstPasswordEntries.SelectedItem = duplicatedEntry
        LoadEditor(duplicatedEntry)
        UpdateListStatus()
        SetStatus("Eintrag dupliziert und verschlüsselt im Passworttresor gespeichert.")
    End Sub

    Private Sub SaveCurrentEntry()
        ' Without a title nothing is written or saved, and focus returns to the title box.
        If String.IsNullOrWhiteSpace(txtTitle.Text.Trim()) Then
            SetStatus("Bitte zuerst eine Beschreibung / einen Titel eintragen.")
            txtTitle.Focus()
            Return
        End If

        ' With no entry loaded, the editor content becomes a new entry. It is added to _entries
        ' only after WriteEditorToEntry accepts it, so a rejected form leaves the list unchanged.
        Dim isNewEntry As Boolean = _currentEntry Is Nothing
        Dim targetEntry As PasswordManagerEntry = If(isNewEntry, New PasswordManagerEntry(), _currentEntry)

        If Not WriteEditorToEntry(targetEntry, isNewEntry) Then
            Return
        End If

        If isNewEntry Then
            _currentEntry = targetEntry
            _entries.Add(_currentEntry)
        End If

        Dim failureReason As String = Nothing
        If Not SaveVaultFile(failureReason) Then
            RestorePersistedVaultAfterFailure("Eintrag konnte nicht gespeichert werden: " & failureReason)
            Return
        End If

        RefreshStructureControlsPreservingEditor()
        RefreshEntryView()
        ' The dirty flag is cleared before reselecting. The reselection runs under the restore
        ' flag so the selection handler neither reloads the editor nor asks about pending changes.
        SetEditorDirty(False)

        _isRestoringEntrySelection = True
        Try
            lstPasswordEntries.SelectedItem = _currentEntry
        Finally
            _isRestoringEntrySelection = False
        End Try


        UpdateListStatus()
        SetReadyState(True)
        SetStatus("Eintrag verschlüsselt im Passworttresor gespeichert.")
    End Sub

    Private Sub DeleteCurrentEntry()
        If _currentEntry Is Nothing Then
            SetStatus("Kein Eintrag zum Löschen ausgewählt.")
            Return
        End If

        Dim result = HeimdallDialogService.ShowQuestion(
            "Passwort-Eintrag löschen",
            "Soll der ausgewählte Passwort-Eintrag wirklich gelöscht werden?",
            HeimdallDialogButtons.YesNo,
            Nothing,
            True)

        If result <> HeimdallDialogResult.Yes Then
            Return
        End If

        ' Title and list position are captured before removal so the undo dialog can show the name
        ' and RestoreDeletedEntry can reinsert the entry at its old index.
        Dim deletedEntry = _currentEntry
        Dim deletedTitle As String = deletedEntry.Title
        Dim deletedIndex As Integer = _entries.IndexOf(deletedEntry)

        _entries.Remove(deletedEntry)
        ' A tombstone stamped with the current UTC time is recorded together with the removal, so
        ' the deletion is written out by the same save.
        AddOrUpdateTombstone(CreateTombstoneFromEntry(deletedEntry, DateTime.UtcNow))

        Dim failureReason As String = Nothing
        If Not SaveVaultFile(failureReason) Then
            RestorePersistedVaultAfterFailure("Eintrag konnte nicht gelöscht werden: " & failureReason)
            ' On a failed save the removed object's data is still cleared; the restored list comes
            ' from the reload, not from this object.
            deletedEntry.ClearAllData()
            Return
        End If

        ClearEditor()
        RefreshEntryView()
        UpdateListStatus()

        ' Without undo the deleted entry's data is cleared right away. With undo, the deletion is
        ' already on disk while the countdown runs, and only RestoreDeletedEntry brings it back.
        If Not _preferences.DeleteUndoEnabled Then
            deletedEntry.ClearAllData()
            SetStatus("Eintrag endgültig gelöscht.")
            Return
        End If

        Dim undoSeconds = ClampInteger(_preferences.DeleteUndoSeconds, 5, 30, 10)
        SetStatus("Eintrag gelöscht. Wiederherstellung ist noch " & undoSeconds.ToString() & " Sekunden möglich.")
        ShowDeletedEntryUndoDialog(deletedEntry, deletedTitle, deletedIndex, undoSeconds)
    End Sub

    ''' <summary>
    ''' The seconds are clamped again here with the same arguments, so any caller gets the same
    ''' bounds as DeleteCurrentEntry.
    ''' </summary>
    Private Sub ShowDeletedEntryUndoDialog(deletedEntry As PasswordManagerEntry, deletedTitle As String, deletedIndex As Integer, undoSeconds As Integer)
        If deletedEntry Is Nothing Then
            Return
        End If

        Dim safeTitle = If(String.IsNullOrWhiteSpace(deletedTitle), "Unbenannter Eintrag", deletedTitle)
        Dim safeUndoSeconds = ClampInteger(undoSeconds, 5, 30, 10)

        ' Cancel and timeout both give No, so only an explicit Yes restores the entry. The
        ' countdown is neither stopped by input nor paused by the mouse, so the undo window has a
        ' fixed length.
        Dim options As New HeimdallDialogOptions() With {
            .Title = "Eintrag gelöscht",
            .Message = "Der Eintrag """ & safeTitle & """ wurde aus dem Tresor gelöscht." & Environment.NewLine &
                       Environment.NewLine &
                       "Soll er wiederhergestellt und erneut im Passworttresor gespeichert werden?" & Environment.NewLine &
                       Environment.NewLine &
                       "Ohne Auswahl bleibt der Eintrag nach " & safeUndoSeconds.ToString() & " Sekunden endgültig gelöscht.",
            .DialogType = HeimdallDialogType.Question,
            .Buttons = HeimdallDialogButtons.YesNo,
            .DefaultResult = HeimdallDialogResult.Yes,
            .CancelResult = HeimdallDialogResult.No,
            .CountdownSeconds = safeUndoSeconds,
            .CountdownAction = HeimdallDialogCountdownAction.CloseDialog,
            .TimeoutResult = HeimdallDialogResult.No,
            .ShowCountdownProgress = True,
            .StopCountdownOnUserInput = False,
            .PauseCountdownOnMouseOver = False,
            .IsDestructiveAction = False
        }

        Dim dialogResult = HeimdallDialogService.Show(options)
        ' Every result other than Yes, including the timeout, ends with the entry's data cleared.
        If dialogResult.Result <> HeimdallDialogResult.Yes Then
            deletedEntry.ClearAllData()
            SetStatus("Eintrag endgültig gelöscht.")
            Return
        End If

        RestoreDeletedEntry(deletedEntry, deletedIndex)
    End Sub

#End Region 'Suche und Statusanzeigen


End Class
