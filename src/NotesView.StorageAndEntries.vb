' Saves the notes vault to disk and runs the view's entry commands: filtering, selection, create,
' save, duplicate, delete and undo. Each command that changes notes first edits the in-memory
' _entries and _tombstones lists, then calls SaveVaultFile, which writes an encrypted snapshot and
' then starts a backup copy and an online sync. When that save fails, most commands drop the
' in-memory change and reload the vault from the profile. The flags _isSavingVault,
' _isRestoringEntrySelection, _isLoadingEditor and _isLoadingStructureControls mark periods when
' the code itself is changing controls, so handlers can tell those changes apart from user
' actions.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class NotesView
    Inherits UserControl

#Region "Storage"

    ''' <summary>
    ''' Returns False with failureReason set when a precondition or the write fails, and True only
    ''' after the file was written. Callers rely on the False result to undo their in-memory change.
    ''' Login, a loaded vault and a non-blank path are checked before any state is touched.
    ''' </summary>
    Private Function SaveVaultFile(ByRef failureReason As String) As Boolean
        failureReason = Nothing

        If Not SessionManager.IsLoggedIn Then
            failureReason = "Keine aktive Anmeldung."
            Return False
        End If

        If _currentVault Is Nothing Then
            failureReason = "Der Notiztresor ist nicht geladen."
            Return False
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) Then
            failureReason = "Der Pfad des Notiztresors fehlt."
            Return False
        End If

        Dim defaultPasswordBytes As Byte() = Nothing
        Dim vaultPayload As NotesVaultPayload = Nothing

        ' The saving flag is raised before the Try block. The Finally block clears it and
        ' refreshes the action state on every exit, including early returns and exceptions.
        _isSavingVault = True
        UpdateActionState()

        Try
            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()

            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                failureReason = "Profil-Standardpasswort ist nicht verfügbar."
                Return False
            End If

            ' A vault without an id reuses the _vaultId field, or else gets a new hyphenated GUID.
            ' _vaultId is then synced so both values agree.
            If String.IsNullOrWhiteSpace(_currentVault.VaultId) Then
                _currentVault.VaultId = If(String.IsNullOrWhiteSpace(_vaultId), Guid.NewGuid().ToString("D"), _vaultId)
            End If

            _vaultId = _currentVault.VaultId

            ' The payload is built from clones, so the write works on a separate snapshot. Entries
            ' come from the live _entries list and tombstones from _tombstones, not from
            ' _currentVault's own lists. Revision and timestamps are copied unchanged; this method
            ' never increments them.
            vaultPayload = New NotesVaultPayload() With {
                .PayloadType = "HeimdallNotesVault",
                .PayloadVersion = 1,
                .VaultId = _currentVault.VaultId,
                .Revision = _currentVault.Revision,
                .CreatedAtUtc = _currentVault.CreatedAtUtc,
                .UpdatedAtUtc = _currentVault.UpdatedAtUtc,
                .CleanupGeneration = _currentVault.CleanupGeneration,
                .LastCleanupUtc = _currentVault.LastCleanupUtc,
                .Areas = _currentVault.Areas.Select(Function(area) CloneArea(area)).ToList(),
                .Categories = _currentVault.Categories.Select(Function(category) CloneCategory(category)).ToList(),
                .Settings = CloneVaultSettings(_currentVault.Settings),
                .Entries = _entries.Select(Function(entry) ConvertToPayload(entry)).ToList(),
                .Tombstones = _tombstones.Select(Function(tombstone) CloneTombstone(tombstone)).ToList()
            }

            ' On a failed write the service's reason is passed back as is, and _currentVault keeps
            ' its previous values.
            If Not NotesVaultFileService.SaveVaultWithPassword(_vaultFilePath, defaultPasswordBytes, vaultPayload, failureReason) Then
                Return False
            End If

            ' After a successful write, _currentVault is overwritten from the payload so it
            ' mirrors what was stored. The lists are cloned again because the payload is wiped in
            ' Finally. Entries are not copied back; _entries stays their source.
            _currentVault.PayloadType = vaultPayload.PayloadType
            _currentVault.PayloadVersion = vaultPayload.PayloadVersion
            _currentVault.VaultId = vaultPayload.VaultId
            _currentVault.Revision = vaultPayload.Revision
            _currentVault.CreatedAtUtc = vaultPayload.CreatedAtUtc
            _currentVault.UpdatedAtUtc = vaultPayload.UpdatedAtUtc
            _currentVault.CleanupGeneration = vaultPayload.CleanupGeneration
            _currentVault.LastCleanupUtc = vaultPayload.LastCleanupUtc
            _currentVault.Areas = vaultPayload.Areas.Select(Function(area) CloneArea(area)).ToList()
            _currentVault.Categories = vaultPayload.Categories.Select(Function(category) CloneCategory(category)).ToList()
            _currentVault.Settings = CloneVaultSettings(vaultPayload.Settings)
            _currentVault.Tombstones = vaultPayload.Tombstones.Select(Function(tombstone) CloneTombstone(tombstone)).ToList()

            ' _tombstones is rebuilt from fresh clones, so it never shares objects with
            ' _currentVault.Tombstones.
            _tombstones.Clear()
            _tombstones.AddRange(_currentVault.Tombstones.Select(Function(tombstone) CloneTombstone(tombstone)))

            ' Every successful local save counts as an unsynced online change.
            ' _syncOnCloseAttempted is reset so a sync at close can be tried again.
            _hasUnsyncedOnlineChanges = True
            _syncOnCloseAttempted = False

            UpdateVaultStorageDisplay()
            ' The backup runs only after the local write succeeded. Backup problems are caught
            ' inside that method and only shown as status, so they never change this method's
            ' result.
            TryCreateBackupCopyAfterLocalSave()
            BeginOnlineSyncAfterSave()

            Return True
        Catch ex As Exception
            ' Any exception becomes the failure reason instead of reaching the caller.
            failureReason = ex.Message
            Return False
        Finally
            ' Runs on every exit path, so the payload snapshot and the password bytes are wiped
            ' even after an early return or an exception.
            NotesVaultFileService.ClearSensitiveData(vaultPayload)
            SecureZeroSafe(defaultPasswordBytes)
            _isSavingVault = False
            UpdateActionState()
        End Try
    End Function

    ''' <summary>
    ''' Copies the freshly written vault file into the backup folder named in the profile, which is
    ''' read with a copy of the root secret. It returns silently when backups are off, the file is
    ''' missing or no secret is available. Any other problem is shown as status and never thrown.
    ''' </summary>
    Private Sub TryCreateBackupCopyAfterLocalSave()
        If _preferences Is Nothing OrElse _preferences.UseBackupStorage = False Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not File.Exists(_vaultFilePath) Then
            Return
        End If

        Dim backupSecret As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            backupSecret = SessionManager.GetRootSecretCopy()

            If backupSecret Is Nothing OrElse backupSecret.Length = 0 Then
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, backupSecret, profilePayload, failureReason) Then
                SetStatus("Sicherung nicht erstellt: " & failureReason)
                Return
            End If

            Dim backupRoot As String = String.Empty

            If profilePayload IsNot Nothing AndAlso profilePayload.Storage IsNot Nothing Then
                ' The If guards a null path before Trim is called.
                backupRoot = If(profilePayload.Storage.BackupStoragePath, String.Empty).Trim()
            End If

            If String.IsNullOrWhiteSpace(backupRoot) Then
                SetStatus("Sicherung nicht erstellt: Sicherungsspeicher ist nicht eingerichtet.")
                Return
            End If

            ' Creates the folder if it is missing; an existing folder is left alone.
            Directory.CreateDirectory(backupRoot)

            Dim baseName As String = Path.GetFileNameWithoutExtension(_vaultFilePath)

            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "NotesVault"
            End If

            ' The name uses local time down to milliseconds, so for base name Notes it looks like
            ' Notes_yyyyMMdd_HHmmssfff.hnv.
            Dim backupFilePath As String = Path.Combine(
                backupRoot,
                baseName & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmssfff") & ".hnv"
            )

            ' Overwrite is False, so an existing file with the same name makes the copy throw. The
            ' outer Catch reports that as status.
            File.Copy(_vaultFilePath, backupFilePath, False)

            ' Pruning runs after the copy, so the new file counts toward the limit.
            PruneOldBackups(backupRoot, baseName)
        Catch ex As Exception
            SetStatus("Sicherung konnte nicht erstellt werden: " & ex.Message)
        Finally
            SecureZeroSafe(backupSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the newest MaxBackupFiles files matching baseName_*.hnv, ordered by last write time
    ''' and then by name descending, and deletes the rest. For example, with MaxBackupFiles + 2
    ''' matching files, the two oldest are deleted. Errors are swallowed, so pruning never fails a
    ''' backup.
    ''' </summary>
    Private Shared Sub PruneOldBackups(backupRoot As String, baseName As String)
        Try
            Dim backupFiles = New DirectoryInfo(backupRoot).GetFiles(baseName & "_*.hnv", SearchOption.TopDirectoryOnly).OrderByDescending(Function(fileInfo) fileInfo.LastWriteTimeUtc).ThenByDescending(Function(fileInfo) fileInfo.Name, StringComparer.OrdinalIgnoreCase).ToList()

            For Each backupFile As FileInfo In backupFiles.Skip(MaxBackupFiles)
                Try
                    backupFile.Delete()
                Catch
                    ' Nicht löschbare Sicherungen werden übersprungen.
                End Try
            Next
        Catch
            ' Das Bereinigen alter Sicherungen bricht keinen Sicherungsvorgang ab.
        End Try
    End Sub

    ''' <summary>
    ''' Reloading from the profile throws away unsaved in-memory changes, so the view matches the
    ''' file again. The message is set last.
    ''' </summary>
    Private Sub RestorePersistedVaultAfterFailure(message As String)
        LoadVaultFromActiveProfile()
        SetStatus(message)
    End Sub

    Private Sub UpdateVaultStorageDisplay()
        If txtNotesFilePath Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) Then
            txtNotesFilePath.Text = "Kein Notiztresor festgelegt."
            SetHeimdallToolTip(txtNotesFilePath, "Notiztresor", "Für die Notizen ist kein lokaler Tresorpfad festgelegt.")
            Return
        End If

        ' The existence check runs at display time, so a path whose file is not yet written shows
        ' that it will be created.
        Dim existenceInfo As String = If(File.Exists(_vaultFilePath), "Vorhanden", "Wird neu erstellt")
        txtNotesFilePath.Text = _vaultFilePath & "  (" & existenceInfo & ")"
        SetHeimdallToolTip(txtNotesFilePath, "Lokaler Notiztresor", _vaultFilePath)
    End Sub

#End Region

#Region "Filtering and selection"

    ''' <summary>
    ''' Items that are not a NotesEntry are hidden. A blank area filter shows all areas; otherwise
    ''' AreaId must match, ignoring case. A trimmed query is then matched as a case-insensitive
    ''' substring of title, scope, category or content, so " rech " matches the title "Rechnung".
    ''' </summary>
    Private Function FilterNotes(item As Object) As Boolean
        Dim entry As NotesEntry = TryCast(item, NotesEntry)

        If entry Is Nothing Then
            Return False
        End If

        Dim selectedAreaId As String = GetSelectedAreaFilterId()

        If Not String.IsNullOrWhiteSpace(selectedAreaId) AndAlso Not String.Equals(entry.AreaId, selectedAreaId, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim query As String = If(txtSearch Is Nothing, String.Empty, txtSearch.Text).Trim()

        If String.IsNullOrWhiteSpace(query) Then
            Return True
        End If

        Return ContainsSearchText(entry.Title, query) OrElse ContainsSearchText(entry.Scope, query) OrElse ContainsSearchText(entry.Category, query) OrElse ContainsSearchText(entry.GetContentText(), query)
    End Function

    ''' <summary>
    ''' Null or empty values never match.
    ''' </summary>
    Private Shared Function ContainsSearchText(value As String, query As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso value.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The view is refreshed on every text change, so filtering follows each keystroke.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        RefreshEntryView()
    End Sub

    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs)
        ' Clearing raises TextChanged, so the list refresh happens through txtSearch_TextChanged.
        txtSearch.Clear()
    End Sub

    Private Sub cmbAreaFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Selections made while structure controls are being filled are ignored, so loading never
        ' triggers a save.
        If _isLoadingStructureControls Then
            Return
        End If

        Dim selectedAreaId As String = GetSelectedAreaFilterId()
        ' The filter is applied to the list at once, even if saving it later fails.
        RefreshEntryView()

        If _currentVault Is Nothing Then
            Return
        End If

        ' Settings are created on demand for vaults that have none.
        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New NotesVaultSettingsPayload()
        End If

        ' No save is made when the choice equals the stored value, for example when the user
        ' switches back to it.
        If String.Equals(_persistedAreaFilterId, selectedAreaId, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _currentVault.Settings.PreferredAreaFilterId = selectedAreaId

        Dim failureReason As String = Nothing

        If SaveVaultFile(failureReason) Then
            ' _persistedAreaFilterId changes only after a successful save, so later changes are
            ' still compared against the stored value.
            _persistedAreaFilterId = selectedAreaId
        Else
            SetStatus("Bereichsfilter konnte nicht gespeichert werden: " & failureReason)
        End If
    End Sub

    Private Sub lstNotes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignores selection changes made by the code itself, such as putting back the previous
        ' entry below.
        If _isRestoringEntrySelection Then
            Return
        End If

        Dim selectedEntry As NotesEntry = TryCast(lstNotes.SelectedItem, NotesEntry)

        ' A selection that already matches the editor's entry needs no work. Commands that set
        ' _currentEntry before selecting an entry end here.
        If ReferenceEquals(selectedEntry, _currentEntry) Then
            Return
        End If

        ' If the user keeps unsaved edits, the list selection is put back to the edited entry. The
        ' guard makes this handler ignore that change.
        If Not TryResolvePendingEditorChanges("eine andere Notiz auswählst") Then
            _isRestoringEntrySelection = True

            Try
                lstNotes.SelectedItem = _currentEntry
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

#Region "Entry commands"

    Private Sub btnNewEntry_Click(sender As Object, e As RoutedEventArgs)
        If Not TryResolvePendingEditorChanges("eine neue Notiz anlegst") Then
            Return
        End If

        ' Deselecting under the guard skips the selection handler, because pending edits were
        ' already resolved. With no current entry, SaveCurrentEntry creates a new one.
        _isRestoringEntrySelection = True

        Try
            lstNotes.SelectedItem = Nothing
        Finally
            _isRestoringEntrySelection = False
        End Try

        ClearEditor()
        txtTitle.Focus()
        SetStatus("Bereit für eine neue Notiz.")
    End Sub

    Private Sub btnSaveEntry_Click(sender As Object, e As RoutedEventArgs)
        SaveCurrentEntry()
    End Sub

    Private Sub btnClearEditor_Click(sender As Object, e As RoutedEventArgs)
        If TryResolvePendingEditorChanges("den Editor leerst") Then
            ClearEditor()
            lstNotes.SelectedItem = Nothing
            SetStatus("Eingabefelder geleert.")
        End If
    End Sub

    Private Sub btnDuplicateEntry_Click(sender As Object, e As RoutedEventArgs)
        If _currentEntry Is Nothing Then
            SetStatus("Keine Notiz zum Duplizieren ausgewählt.")
            Return
        End If

        If Not TryResolvePendingEditorChanges("die Notiz duplizierst") Then
            Return
        End If

        ' The copy gets a new Id, a copy title and fresh matching timestamps. It becomes current
        ' before saving, so the payload includes it.
        Dim duplicatedEntry As NotesEntry = _currentEntry.CreateCopy()
        duplicatedEntry.Id = Guid.NewGuid()
        duplicatedEntry.Title = MakeCopyTitle(duplicatedEntry.Title)
        duplicatedEntry.CreatedAtUtc = DateTime.UtcNow
        duplicatedEntry.UpdatedAtUtc = duplicatedEntry.CreatedAtUtc

        _entries.Add(duplicatedEntry)
        _currentEntry = duplicatedEntry

        Dim failureReason As String = Nothing

        ' On failure the copy is removed and wiped, and the vault is reloaded from the profile.
        If Not SaveVaultFile(failureReason) Then
            _entries.Remove(duplicatedEntry)
            duplicatedEntry.ClearAllData()
            RestorePersistedVaultAfterFailure("Notiz konnte nicht dupliziert werden: " & failureReason)
            Return
        End If

        RefreshEntryView()
        ' _currentEntry already points to the copy, so the SelectionChanged raised here returns at
        ' its reference check.
        lstNotes.SelectedItem = duplicatedEntry
        LoadEditor(duplicatedEntry)
        SetEditorDirty(False)
        UpdateListStatus()
        SetStatus("Notiz wurde dupliziert und verschlüsselt gespeichert.")
    End Sub

    Private Sub btnDeleteEntry_Click(sender As Object, e As RoutedEventArgs)
        DeleteCurrentEntry()
    End Sub

#End Region

#Region "Editor and deletion"

    ''' <summary>
    ''' Returns True only when the entry was written and the vault saved. A blank title or a refusal
    ''' from WriteEditorToEntry stops the save before anything is added to _entries.
    ''' </summary>
    Private Function SaveCurrentEntry() As Boolean
        If String.IsNullOrWhiteSpace(txtTitle.Text.Trim()) Then
            SetStatus("Bitte zuerst einen Titel eintragen.")
            txtTitle.Focus()
            Return False
        End If

        Dim isNewEntry As Boolean = (_currentEntry Is Nothing)
        Dim entry As NotesEntry = If(isNewEntry, New NotesEntry(), _currentEntry)

        If Not WriteEditorToEntry(entry, isNewEntry) Then
            Return False
        End If

        ' A new entry joins the list only after the editor values were written into it.
        If isNewEntry Then
            _currentEntry = entry
            _entries.Add(entry)
        End If

        Dim failureReason As String = Nothing

        If Not SaveVaultFile(failureReason) Then
            ' A failed new entry is removed and wiped. For an existing entry, the edited in-memory
            ' object is replaced by reloading the stored vault.
            If isNewEntry Then
                _entries.Remove(entry)
                entry.ClearAllData()
                _currentEntry = Nothing
            End If

            RestorePersistedVaultAfterFailure("Notiz konnte nicht gespeichert werden: " & failureReason)
            Return False
        End If

        ' Structure controls are refreshed before the list because saving may have added areas or
        ' categories. The selection is then restored under the guard.
        RefreshStructureControlsPreservingEditor()
        RefreshEntryView()
        SetEditorDirty(False)

        _isRestoringEntrySelection = True

        Try
            lstNotes.SelectedItem = _currentEntry
        Finally
            _isRestoringEntrySelection = False
        End Try

        UpdateListStatus()
        UpdateDateDisplay(_currentEntry)
        SetStatus("Notiz verschlüsselt im Notiztresor gespeichert.")
        Return True
    End Function

    Private Sub DeleteCurrentEntry()
        If _currentEntry Is Nothing Then
            SetStatus("Keine Notiz zum Löschen ausgewählt.")
            Return
        End If

        ' Nothing changes unless the user confirms with Yes.
        Dim answer As HeimdallDialogResult = HeimdallDialogService.ShowQuestion(
            "Notiz löschen",
            "Soll die ausgewählte Notiz wirklich gelöscht werden?",
            HeimdallDialogButtons.YesNo,
            Nothing,
            True
        )

        If answer <> HeimdallDialogResult.Yes Then
            Return
        End If

        Dim deletedEntry As NotesEntry = _currentEntry
        ' The index and the title are captured before removal, because undo restores the entry at
        ' the same position and the entry's data may be wiped later.
        Dim deletedIndex As Integer = _entries.IndexOf(deletedEntry)
        Dim deletedTitle As String = deletedEntry.Title
        _entries.Remove(deletedEntry)
        ' The tombstone records the deletion time and is saved together with the removal in the
        ' same write.
        AddOrUpdateTombstone(CreateTombstoneFromEntry(deletedEntry, DateTime.UtcNow))

        Dim failureReason As String = Nothing

        If Not SaveVaultFile(failureReason) Then
            deletedEntry.ClearAllData()
            RestorePersistedVaultAfterFailure("Notiz konnte nicht gelöscht werden: " & failureReason)
            Return
        End If

        ClearEditor()
        RefreshEntryView()
        UpdateListStatus()

        ' With undo turned off, the removed entry is wiped at once.
        If Not _preferences.DeleteUndoEnabled Then
            deletedEntry.ClearAllData()
            SetStatus("Notiz endgültig gelöscht.")
            Return
        End If

        ' The countdown length goes through ClampInteger with bounds 5 and 30 before it is shown
        ' in the dialog.
        ShowDeletedEntryUndoDialog(deletedEntry, deletedTitle, deletedIndex, ClampInteger(_preferences.DeleteUndoSeconds, 5, 30, 10))
    End Sub

    ''' <summary>
    ''' The deletion is already saved when this dialog appears. Enter means Yes, while cancel and
    ''' the countdown timeout both mean No. The countdown keeps running during input or mouse hover.
    ''' Any result other than Yes, including no response, wipes the entry for good.
    ''' </summary>
    Private Sub ShowDeletedEntryUndoDialog(deletedEntry As NotesEntry, deletedTitle As String, deletedIndex As Integer, undoSeconds As Integer)
        Dim entryTitle As String = If(String.IsNullOrWhiteSpace(deletedTitle), "Unbenannte Notiz", deletedTitle)

        Dim dialogOptions As New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Notiz gelöscht",
            .Message = "Die Notiz """ & entryTitle & """ wurde gelöscht." & Environment.NewLine & Environment.NewLine & "Soll sie wiederhergestellt werden? Ohne Auswahl bleibt sie nach " & undoSeconds.ToString(CultureInfo.InvariantCulture) & " Sekunden endgültig gelöscht.",
            .DialogType = HeimdallDialogType.Question,
            .Buttons = HeimdallDialogButtons.YesNo,
            .DefaultResult = HeimdallDialogResult.Yes,
            .CancelResult = HeimdallDialogResult.No,
            .CountdownSeconds = undoSeconds,
            .CountdownAction = HeimdallDialogCountdownAction.CloseDialog,
            .TimeoutResult = HeimdallDialogResult.No,
            .ShowCountdownProgress = True,
            .StopCountdownOnUserInput = False,
            .PauseCountdownOnMouseOver = False
        }

        Dim response As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)

        If response IsNot Nothing AndAlso response.Result = HeimdallDialogResult.Yes Then
            RestoreDeletedEntry(deletedEntry, deletedIndex)
            Return
        End If

        deletedEntry.ClearAllData()
        SetStatus("Notiz endgültig gelöscht.")
    End Sub

    Private Sub RestoreDeletedEntry(deletedEntry As NotesEntry, deletedIndex As Integer)
        ' The tombstone is removed and UpdatedAtUtc is set to now, so the next save stores the
        ' entry as live again.
        RemoveTombstone(deletedEntry.Id)
        deletedEntry.UpdatedAtUtc = DateTime.UtcNow
        ' The index is clamped to the current list size. A deleted index of 4 with 3 entries left
        ' inserts at 3, the end of the list.
        _entries.Insert(Math.Max(0, Math.Min(deletedIndex, _entries.Count)), deletedEntry)

        Dim failureReason As String = Nothing

        ' Unlike the other commands, a failed save keeps the restored entry in memory and marks
        ' the editor dirty, so the user can save it again later.
        If Not SaveVaultFile(failureReason) Then
            RefreshEntryView()
            lstNotes.SelectedItem = deletedEntry
            LoadEditor(deletedEntry)
            SetEditorDirty(True)
            SetStatus("Notiz wurde wiederhergestellt, konnte aber nicht gespeichert werden: " & failureReason)
            Return
        End If

        RefreshEntryView()
        lstNotes.SelectedItem = deletedEntry
        LoadEditor(deletedEntry)
        SetEditorDirty(False)
        SetStatus("Notiz wiederhergestellt und verschlüsselt gespeichert.")
    End Sub

    Private Sub LoadEditor(entry As NotesEntry)
        If entry Is Nothing Then
            Return
        End If

        ' _isLoadingEditor stays True while the fields are filled and is reset in Finally, even if
        ' filling throws.
        _isLoadingEditor = True

        Try
            _currentEntry = entry
            txtTitle.Text = entry.Title
            SetAreaComboValue(entry.AreaId, entry.Scope)
            ' Categories are reloaded for the entry's area before the category value is set, so
            ' the value is looked up among the categories of that area.
            RefreshCategoryEditorItems(entry.AreaId)
            SetCategoryComboValue(entry.CategoryId, entry.Category)
            txtContent.Text = entry.GetContentText()
            UpdateDateDisplay(entry)
            SetEditorDirty(False)
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

#End Region

End Class
