' Keeps the URL vault's in-memory state and its encrypted file in step, and drives the editor and
' list actions that change it. Each mutating action (save, duplicate, delete, area filter change)
' first updates _entries, _tombstones or _currentVault, then calls SaveVaultFile. If that save
' fails, the action undoes what it added and calls RestorePersistedVaultAfterFailure, which
' reloads the vault from the active profile. SaveVaultFile writes a cloned snapshot with the
' profile's default file password, copies the saved metadata back, then starts a backup copy and
' online sync. Actions that replace the editor contents first call TryResolvePendingEditorChanges,
' and _isRestoringEntrySelection stops selection changes made in code from re-entering
' lstUrls_SelectionChanged.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Dialogs

Partial Public Class UrlView
    Inherits UserControl

#Region "Tresor speichern"

    ''' <summary>
    ''' Returns True only after the file was written, otherwise False with a message in
    ''' failureReason. The three precondition checks run before _isSavingVault is set, so those
    ''' early returns leave the busy state and action buttons untouched.
    ''' </summary>
    Private Function SaveVaultFile(ByRef failureReason As String) As Boolean
        failureReason = Nothing

        If Not SessionManager.IsLoggedIn Then
            failureReason = "Keine aktive Anmeldung."
            Return False
        End If

        If _currentVault Is Nothing Then
            failureReason = "Der URL-Tresor ist nicht geladen."
            Return False
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) Then
            failureReason = "Der Pfad des URL-Tresors fehlt."
            Return False
        End If

        Dim filePassword As Byte() = Nothing
        Dim payloadToSave As UrlVaultPayload = Nothing

        ' The busy flag is raised outside the Try, and the Finally resets it on every later exit,
        ' including the early return for a missing password.
        _isSavingVault = True
        UpdateActionState()

        Try
            filePassword = SessionManager.GetDefaultFilePasswordBytes()

            ' A missing or empty password aborts the save. The Finally still runs and zeroes
            ' whatever array was returned.
            If filePassword Is Nothing OrElse filePassword.Length = 0 Then
                failureReason = "Profil-Standardpasswort ist nicht verfügbar."
                Return False
            End If

            If String.IsNullOrWhiteSpace(_currentVault.VaultId) Then
                ' A vault without an id takes the id already held in _vaultId, or a new GUID in
                ' "D" form (hyphenated, 36 characters) when that is empty too. The result is
                ' written back to _vaultId on the next line, so both always agree.
                _currentVault.VaultId = If(String.IsNullOrWhiteSpace(_vaultId), Guid.NewGuid().ToString("D"), _vaultId)
            End If

            _vaultId = _currentVault.VaultId

            ' The snapshot is built entirely from clones because the Finally calls
            ' ClearSensitiveData on it. Clearing it must not wipe the live areas, categories,
            ' settings or tombstones that the view still shows.
            Dim saveVault As New UrlVaultPayload()
            saveVault.PayloadType = "HeimdallUrlVault"
            saveVault.PayloadVersion = 1
            saveVault.VaultId = _currentVault.VaultId
            saveVault.Revision = _currentVault.Revision
            saveVault.CreatedAtUtc = _currentVault.CreatedAtUtc
            saveVault.UpdatedAtUtc = _currentVault.UpdatedAtUtc
            saveVault.CleanupGeneration = _currentVault.CleanupGeneration
            saveVault.LastCleanupUtc = _currentVault.LastCleanupUtc
            saveVault.Areas = _currentVault.Areas.
                Select(Function(area) CloneArea(area)).
                ToList()
            saveVault.Categories = _currentVault.Categories.
                Select(Function(category) CloneCategory(category)).
                ToList()
            saveVault.Settings = CloneVaultSettings(_currentVault.Settings)
            ' Entries come from the bound _entries list, not from _currentVault, so unsaved list
            ' edits reach the file through ConvertToPayload.
            saveVault.Entries = _entries.
                Select(Function(entry) ConvertToPayload(entry)).
                ToList()
            saveVault.Tombstones = _tombstones.
                Select(Function(tombstone) CloneTombstone(tombstone)).
                ToList()
            payloadToSave = saveVault

            If Not UrlVaultFileService.SaveVaultWithPassword(
                _vaultFilePath,
                filePassword,
                payloadToSave,
                failureReason
            ) Then
                Return False
            End If

            ' After a successful write, _currentVault takes its metadata from the snapshot that
            ' was actually saved. Lists are cloned again because payloadToSave is cleared in the
            ' Finally. Entries are not copied back here.
            _currentVault.PayloadType = payloadToSave.PayloadType
            _currentVault.PayloadVersion = payloadToSave.PayloadVersion
            _currentVault.VaultId = payloadToSave.VaultId
            _currentVault.Revision = payloadToSave.Revision
            _currentVault.CreatedAtUtc = payloadToSave.CreatedAtUtc
            _currentVault.UpdatedAtUtc = payloadToSave.UpdatedAtUtc
            _currentVault.CleanupGeneration = payloadToSave.CleanupGeneration
            _currentVault.LastCleanupUtc = payloadToSave.LastCleanupUtc
            _currentVault.Areas = payloadToSave.Areas.
                Select(Function(area) CloneArea(area)).
                ToList()
            _currentVault.Categories = payloadToSave.Categories.
                Select(Function(category) CloneCategory(category)).
                ToList()
            _currentVault.Settings = CloneVaultSettings(payloadToSave.Settings)
            _currentVault.Tombstones = payloadToSave.Tombstones.
                Select(Function(tombstone) CloneTombstone(tombstone)).
                ToList()
            ' The working tombstone list is rebuilt from separate clones so it never shares
            ' objects with _currentVault.Tombstones.
            _tombstones.Clear()
            _tombstones.AddRange(_currentVault.Tombstones.
                                 Select(Function(tombstone) CloneTombstone(tombstone)))
            ' A successful local save marks the vault as differing from the online copy and resets
            ' the close-time sync attempt, so closing can try to sync again.
            _hasUnsyncedOnlineChanges = True
            _syncOnCloseAttempted = False
            UpdateVaultStorageDisplay()
            ' The backup runs only after a successful local write. It catches its own errors and
            ' reports them through the status line, so a failed backup never turns the save into a
            ' failure.
            TryCreateBackupCopyAfterLocalSave()
            BeginOnlineSyncAfterSave()
            Return True
        Catch ex As Exception
            failureReason = ex.Message
            Return False
        Finally
            ' The snapshot is cleared, the password bytes are zeroed and the busy state is reset
            ' on every path. A Nothing snapshot or password reaches these calls when the save
            ' stops before they were set.
            UrlVaultFileService.ClearSensitiveData(payloadToSave)
            SecureZeroSafe(filePassword)
            _isSavingVault = False
            UpdateActionState()
        End Try
    End Function

    ''' <summary>
    ''' Copies the just-written vault file into the backup folder named in the profile. It does
    ''' nothing when backups are disabled, preferences are missing, the path is blank or the file
    ''' does not exist. Errors only set a status message.
    ''' </summary>
    Private Sub TryCreateBackupCopyAfterLocalSave()
        If _preferences Is Nothing OrElse Not _preferences.UseBackupStorage Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not File.Exists(_vaultFilePath) Then
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            ' The profile's backup path is only available inside the encrypted profile payload, so
            ' the root secret is needed to load it. The copy is zeroed in the Finally.
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                payload,
                failureReason
            ) Then
                SetStatus("Sicherung nicht erstellt: " & failureReason)
                Return
            End If

            Dim backupRoot As String = String.Empty

            If payload IsNot Nothing AndAlso payload.Storage IsNot Nothing Then
                ' A Nothing path is treated as empty and trimmed, so a path of only spaces counts
                ' as not configured.
                backupRoot = If(payload.Storage.BackupStoragePath, String.Empty).Trim()
            End If

            If String.IsNullOrWhiteSpace(backupRoot) Then
                SetStatus("Sicherung nicht erstellt: Sicherungsspeicher ist nicht eingerichtet.")
                Return
            End If

            ' Creates the backup folder, or does nothing if it already exists.
            Directory.CreateDirectory(backupRoot)

            ' A vault path whose name part is blank falls back to "UrlVault", so backups still get
            ' a usable prefix.
            Dim baseName As String = Path.GetFileNameWithoutExtension(_vaultFilePath)

            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "UrlVault"
            End If

            ' The name is the base name, an underscore, the local time from year down to
            ' milliseconds, and ".huv". PruneOldBackups matches backups using the same prefix.
            Dim backupFileName As String = baseName & "_" &
                DateTime.Now.ToString("yyyyMMdd_HHmmssfff") & ".huv"
            Dim backupFilePath As String = Path.Combine(backupRoot, backupFileName)
            ' Overwriting is disabled, so a second backup in the same millisecond throws. The
            ' Catch turns that into a status message.
            File.Copy(_vaultFilePath, backupFilePath, False)
            PruneOldBackups(backupRoot, baseName)
        Catch ex As Exception
            SetStatus("Sicherung konnte nicht erstellt werden: " & ex.Message)
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the newest MaxBackupFiles backups, sorted by last write time with name descending as a
    ''' tie-breaker, and deletes the rest. For example, with MaxBackupFiles + 2 matching files, only
    ''' the two oldest are removed. The pattern matches any .huv file whose name starts with the
    ''' base name and an underscore.
    ''' </summary>
    Private Shared Sub PruneOldBackups(backupRoot As String, baseName As String)
        Try
            Dim backupFiles As List(Of FileInfo) =
                New DirectoryInfo(backupRoot).
                    GetFiles(baseName & "_*.huv", SearchOption.TopDirectoryOnly).
                    OrderByDescending(Function(fileInfo) fileInfo.LastWriteTimeUtc).
                    ThenByDescending(Function(fileInfo) fileInfo.Name, StringComparer.OrdinalIgnoreCase).
                    ToList()

            ' Skip leaves the newest files in place. Each delete failure is ignored on its own, so
            ' the remaining old files are still tried.
            For Each obsoleteBackup As FileInfo In backupFiles.Skip(MaxBackupFiles)
                Try
                    obsoleteBackup.Delete()
                Catch
                    ' Alte Sicherung kann später erneut versucht werden.
                End Try
            Next
        Catch
            ' Bereinigung ist nur Komfortfunktion.
        End Try
    End Sub

    ''' <summary>
    ''' Reloading discards in-memory changes left by a failed save, such as edited fields or a
    ''' removed entry. The message is set after the reload, so it is the last status written.
    ''' </summary>
    Private Sub RestorePersistedVaultAfterFailure(message As String)
        LoadVaultFromActiveProfile()
        SetStatus(message)
    End Sub

    Private Sub UpdateVaultStorageDisplay()
        ' Returns early when the path text box does not exist yet, so the method can be called
        ' before the control is fully built.
        If txtUrlFilePath Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) Then
            txtUrlFilePath.Text = "Kein URL-Tresor festgelegt."
            SetHeimdallToolTip(
                txtUrlFilePath,
                "URL-Tresor",
                "Für den URL-Speicher ist kein lokaler Tresorpfad festgelegt."
            )
            Return
        End If

        ' The suffix is "Vorhanden" when the file already exists, otherwise "Wird neu erstellt",
        ' because the first save will create it.
        Dim fileStatus As String = If(File.Exists(_vaultFilePath), "Vorhanden", "Wird neu erstellt")
        txtUrlFilePath.Text = _vaultFilePath & "  (" & fileStatus & ")"
        SetHeimdallToolTip(
            txtUrlFilePath,
            "Lokaler URL-Tresor",
            _vaultFilePath
        )
    End Sub

#End Region

#Region "Suche"

    ''' <summary>
    ''' Filter predicate for the entry view. The area filter is checked first and compares ids
    ''' case-insensitively. The trimmed search text then has to appear, ignoring case, in the title,
    ''' scope, category, URL or note. For example, the search "git" matches the title "GitLab".
    ''' Blank search text passes every entry in the chosen area.
    ''' </summary>
    Private Function FilterUrls(item As Object) As Boolean
        Dim entry As UrlEntry = TryCast(item, UrlEntry)

        If entry Is Nothing Then
            Return False
        End If

        Dim selectedAreaFilterId As String = GetSelectedAreaFilterId()

        If Not String.IsNullOrWhiteSpace(selectedAreaFilterId) AndAlso
           Not String.Equals(entry.AreaId, selectedAreaFilterId, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim searchText As String = If(txtSearch Is Nothing, String.Empty, txtSearch.Text).Trim()

        If String.IsNullOrWhiteSpace(searchText) Then
            Return True
        End If

        Return ContainsSearchText(entry.Title, searchText) OrElse
               ContainsSearchText(entry.Scope, searchText) OrElse
               ContainsSearchText(entry.Category, searchText) OrElse
               ContainsSearchText(entry.Url, searchText) OrElse
               ContainsSearchText(entry.GetNoteText(), searchText)
    End Function

    Private Shared Function ContainsSearchText(value As String, query As String) As Boolean
        ' A Nothing or empty field never matches. An empty query never reaches this function,
        ' because FilterUrls returns earlier.
        Return Not String.IsNullOrEmpty(value) AndAlso value.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        RefreshEntryView()
    End Sub

    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs)
        txtSearch.Clear()
    End Sub

    Private Sub cmbAreaFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Selection changes made while the structure controls are being filled are ignored, so
        ' loading does not trigger a save.
        If _isLoadingStructureControls Then
            Return
        End If

        Dim selectedAreaFilterId As String = GetSelectedAreaFilterId()
        ' The view is refreshed before anything is persisted, so the filter applies even if saving
        ' the preference fails.
        RefreshEntryView()

        If _currentVault Is Nothing Then
            Return
        End If

        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New UrlVaultSettingsPayload()
        End If

        ' Skips the file write when the selection equals the last saved filter id, compared
        ' case-insensitively. After a failed save, _persistedAreaFilterId keeps its old value, so
        ' the next change tries to save again.
        If String.Equals(_persistedAreaFilterId, selectedAreaFilterId, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _currentVault.Settings.PreferredAreaFilterId = selectedAreaFilterId

        Dim failureReason As String = Nothing

        If SaveVaultFile(failureReason) Then
            _persistedAreaFilterId = selectedAreaFilterId
            Return
        End If

        SetStatus("Bereichsfilter konnte nicht gespeichert werden: " & failureReason)
    End Sub

#End Region

#Region "Auswahl"

    Private Sub lstUrls_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Changes made in code while the selection is being reset are ignored here, so they do not
        ' prompt again or reload the editor.
        If _isRestoringEntrySelection Then
            Return
        End If

        Dim selectedEntry As UrlEntry = TryCast(lstUrls.SelectedItem, UrlEntry)

        If ReferenceEquals(selectedEntry, _currentEntry) Then
            Return
        End If

        ' If the user keeps unresolved edits, the list goes back to the entry being edited. The
        ' flag makes that reset pass straight through this handler.
        If Not TryResolvePendingEditorChanges("einen anderen URL-Eintrag auswählst") Then
            _isRestoringEntrySelection = True

            Try
                lstUrls.SelectedItem = _currentEntry
            Finally
                _isRestoringEntrySelection = False
            End Try

            Return
        End If

        If selectedEntry Is Nothing Then
            ClearEditor()
            Return
        End If

        LoadEditor(selectedEntry)
    End Sub

#End Region

#Region "Buttons"

    Private Sub btnNewEntry_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("einen neuen URL-Eintrag anlegst") Then
            Return
        End If

        ' Clearing the selection under the flag keeps the selection handler from asking about
        ' pending changes a second time.
        _isRestoringEntrySelection = True

        Try
            lstUrls.SelectedItem = Nothing
        Finally
            _isRestoringEntrySelection = False
        End Try

        ClearEditor()
        txtTitle.Focus()
        SetStatus("Bereit für einen neuen URL-Eintrag.")
    End Sub

    Private Sub btnSaveEntry_Click(sender As Object, e As RoutedEventArgs)
        SaveCurrentEntry()
    End Sub

    Private Sub btnOpenPrivateBrowser_Click(sender As Object, e As RoutedEventArgs)
        Dim normalizedUrl As String = Nothing

        ' Only addresses that TryNormalizeHttpUrl accepts are opened, and they are opened in their
        ' normalized form. Anything else shows a warning and returns focus to the URL field.
        If Not HeimdallPrivateBrowserWindow.TryNormalizeHttpUrl(txtUrl.Text, normalizedUrl) Then
            HeimdallDialogService.ShowWarning(
                "URL kann nicht privat geöffnet werden",
                "Bitte gib eine gültige HTTP- oder HTTPS-Adresse ein.",
                Nothing
            )

            txtUrl.Focus()
            Return
        End If

        Try
            Dim browserWindow As New HeimdallPrivateBrowserWindow(normalizedUrl)
            browserWindow.Show()
            SetStatus("URL in einer privaten Heimdall-Browsersitzung geöffnet.")
        Catch ex As Exception
            HeimdallDialogService.ShowError(
                "Private Browsersitzung konnte nicht geöffnet werden",
                ex.Message,
                Nothing
            )
        End Try
    End Sub

    Private Sub btnClearEditor_Click(sender As Object, e As RoutedEventArgs)
        ' Pending edits are resolved before the fields are cleared and the selection is dropped.
        If Not TryResolvePendingEditorChanges("den Editor leerst") Then
            Return
        End If

        ClearEditor()
        lstUrls.SelectedItem = Nothing
        SetStatus("Eingabefelder geleert.")
    End Sub

    Private Sub btnDuplicateEntry_Click(sender As Object, e As RoutedEventArgs)
        ' The early check for no selected entry avoids prompting about pending changes when there
        ' is nothing to duplicate.
        If _currentEntry Is Nothing Then
            SetStatus("Kein URL-Eintrag zum Duplizieren ausgewählt.")
            Return
        End If

        If Not TryResolvePendingEditorChanges("den URL-Eintrag duplizierst") Then
            Return
        End If

        ' The copy gets a new id, a copy title and fresh creation and update times, so it is
        ' stored as a separate entry. It is added to the list before saving because SaveVaultFile
        ' reads _entries.
        Dim duplicateEntry As UrlEntry = _currentEntry.CreateCopy()
        duplicateEntry.Id = Guid.NewGuid()
        duplicateEntry.Title = MakeCopyTitle(duplicateEntry.Title)
        duplicateEntry.CreatedAtUtc = DateTime.UtcNow
        duplicateEntry.UpdatedAtUtc = duplicateEntry.CreatedAtUtc

        _entries.Add(duplicateEntry)
        _currentEntry = duplicateEntry

        Dim failureReason As String = Nothing

        ' On failure the copy is taken out of the list, its data is cleared, and the vault is
        ' reloaded from the file.
        If Not SaveVaultFile(failureReason) Then
            _entries.Remove(duplicateEntry)
            duplicateEntry.ClearAllData()
            RestorePersistedVaultAfterFailure("URL-Eintrag konnte nicht dupliziert werden: " & failureReason)
            Return
        End If

        RefreshEntryView()
        lstUrls.SelectedItem = duplicateEntry
        LoadEditor(duplicateEntry)
        SetEditorDirty(False)
        UpdateListStatus()
        SetStatus("URL-Eintrag wurde dupliziert und verschlüsselt gespeichert.")
    End Sub

    Private Sub btnDeleteEntry_Click(sender As Object, e As RoutedEventArgs)
        DeleteCurrentEntry()
    End Sub

    ''' <summary>
    ''' Title and URL must be non-blank after trimming. A Nothing _currentEntry means a new entry is
    ''' being created. If WriteEditorToEntry rejects the input, the method stops before the list is
    ''' changed.
    ''' </summary>
    Private Function SaveCurrentEntry() As Boolean
        If String.IsNullOrWhiteSpace(txtTitle.Text.Trim()) Then
            SetStatus("Bitte zuerst einen Titel eintragen.")
            txtTitle.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(txtUrl.Text.Trim()) Then
            SetStatus("Bitte zuerst eine URL eintragen.")
            txtUrl.Focus()
            Return False
        End If

        Dim createsNewEntry As Boolean = _currentEntry Is Nothing
        Dim entry As UrlEntry = If(createsNewEntry, New UrlEntry(), _currentEntry)

        If Not WriteEditorToEntry(entry, createsNewEntry) Then
            Return False
        End If

        If createsNewEntry Then
            _currentEntry = entry
            _entries.Add(entry)
        End If

        Dim failureReason As String = Nothing

        ' Only a new entry is removed and cleared here. For an existing entry, the reload in
        ' RestorePersistedVaultAfterFailure discards the values already written into it.
        If Not SaveVaultFile(failureReason) Then
            If createsNewEntry Then
                _entries.Remove(entry)
                entry.ClearAllData()
                _currentEntry = Nothing
            End If

            RestorePersistedVaultAfterFailure("URL-Eintrag konnte nicht gespeichert werden: " & failureReason)
            Return False
        End If

        ' Structure controls and the view are refreshed first so the saved entry is visible. It is
        ' then reselected under the flag, so the selection handler does not reload the editor.
        RefreshStructureControlsPreservingEditor()
        RefreshEntryView()
        SetEditorDirty(False)
        _isRestoringEntrySelection = True

        Try
            lstUrls.SelectedItem = _currentEntry
        Finally
            _isRestoringEntrySelection = False
        End Try

        UpdateListStatus()
        UpdateDateDisplay(_currentEntry)
        SetStatus("URL-Eintrag verschlüsselt im URL-Tresor gespeichert.")
        Return True
    End Function

    ''' <summary>
    ''' Asks for confirmation, removes the entry and records a tombstone stamped with the current
    ''' UTC time, then saves. The index and title are captured before removal so an undo can put the
    ''' entry back in place.
    ''' </summary>
    Private Sub DeleteCurrentEntry()
        If _currentEntry Is Nothing Then
            SetStatus("Kein URL-Eintrag zum Löschen ausgewählt.")
            Return
        End If

        Dim answer As HeimdallDialogResult = HeimdallDialogService.ShowQuestion(
            "URL-Eintrag löschen",
            "Soll der ausgewählte URL-Eintrag wirklich gelöscht werden?",
            HeimdallDialogButtons.YesNo,
            Nothing,
            True
        )

        If answer <> HeimdallDialogResult.Yes Then
            Return
        End If

        Dim deletedEntry As UrlEntry = _currentEntry
        Dim deletedIndex As Integer = _entries.IndexOf(deletedEntry)
        Dim deletedTitle As String = deletedEntry.Title

        _entries.Remove(deletedEntry)
        AddOrUpdateTombstone(CreateTombstoneFromEntry(deletedEntry, DateTime.UtcNow))

        Dim failureReason As String = Nothing

        ' On failure the entry object is cleared and the vault is reloaded from the file, which
        ' brings back the persisted entry without the new tombstone.
        If Not SaveVaultFile(failureReason) Then
            deletedEntry.ClearAllData()
            RestorePersistedVaultAfterFailure("URL-Eintrag konnte nicht gelöscht werden: " & failureReason)
            Return
        End If

        ClearEditor()
        RefreshEntryView()
        UpdateListStatus()

        ' With undo disabled, the removed entry's data is cleared at once. Otherwise it stays in
        ' memory until the undo dialog ends.
        If Not _preferences.DeleteUndoEnabled Then
            deletedEntry.ClearAllData()
            SetStatus("URL-Eintrag endgültig gelöscht.")
            Return
        End If

        ' The undo time comes from the preferences, limited by ClampInteger to between 5 and 30
        ' seconds.
        ShowDeletedEntryUndoDialog(
            deletedEntry,
            deletedTitle,
            deletedIndex,
            ClampInteger(_preferences.DeleteUndoSeconds, 5, 30, 10)
        )
    End Sub

    ''' <summary>
    ''' The deletion is already saved when this dialog appears. Only an explicit Yes calls
    ''' RestoreDeletedEntry. A timeout, No, cancel or a Nothing response clears the entry's data for
    ''' good. The countdown keeps running during mouse hover and user input, so the dialog always
    ''' closes after undoSeconds.
    ''' </summary>
    Private Sub ShowDeletedEntryUndoDialog(deletedEntry As UrlEntry, deletedTitle As String, deletedIndex As Integer, undoSeconds As Integer)
        Dim title As String = If(String.IsNullOrWhiteSpace(deletedTitle), "Unbenannter URL-Eintrag", deletedTitle)
        Dim dialogOptions As New HeimdallDialogOptions()

        dialogOptions.Owner = Window.GetWindow(Me)
        dialogOptions.Title = "URL-Eintrag gelöscht"
        ' The seconds are formatted with the invariant culture, so the number in the message does
        ' not depend on the current culture.
        dialogOptions.Message =
            "Der URL-Eintrag """ & title & """ wurde gelöscht." & Environment.NewLine & Environment.NewLine &
            "Soll er wiederhergestellt werden? Ohne Auswahl bleibt er nach " & undoSeconds.ToString(CultureInfo.InvariantCulture) & " Sekunden endgültig gelöscht."
        dialogOptions.DialogType = HeimdallDialogType.Question
        dialogOptions.Buttons = HeimdallDialogButtons.YesNo
        dialogOptions.DefaultResult = HeimdallDialogResult.Yes
        dialogOptions.CancelResult = HeimdallDialogResult.No
        dialogOptions.CountdownSeconds = undoSeconds
        dialogOptions.CountdownAction = HeimdallDialogCountdownAction.CloseDialog
        dialogOptions.TimeoutResult = HeimdallDialogResult.No
        dialogOptions.ShowCountdownProgress = True
        dialogOptions.StopCountdownOnUserInput = False
        dialogOptions.PauseCountdownOnMouseOver = False

        Dim response As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)

        If response IsNot Nothing AndAlso response.Result = HeimdallDialogResult.Yes Then
            RestoreDeletedEntry(deletedEntry, deletedIndex)
            Return
        End If

        deletedEntry.ClearAllData()
        SetStatus("URL-Eintrag endgültig gelöscht.")
    End Sub

#End Region

End Class
