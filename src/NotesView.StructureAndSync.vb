' Keeps the notes vault's area and category structure consistent and drives its online sync. A
' structure edit goes through a modal dialog. Its results are merged with snapshots taken
' beforehand, so definitions the dialog dropped survive as inactive records, and categories under
' inactive areas are switched off. Entries are then re-linked to the current names, and the vault
' is saved, or restored if the save fails. Deleted entries become tombstones keyed by the entry
' Guid in "D" form and the notes item type. Syncs on open, after save and on close are each gated
' by the user's preferences, and a running flag stops a second run from starting; the last sync
' target is remembered so the close-time sync can still find the vault file and online name.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class NotesView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Selects the filter option whose AreaId matches areaId, ignoring case.
    ''' _isLoadingStructureControls stays raised while SelectedItem is set and is cleared in
    ''' Finally, even if the assignment throws.
    ''' </summary>
    Private Sub SelectAreaFilter(areaId As String)
        _isLoadingStructureControls = True

        Try
            Dim areaOption As UrlAreaFilterOption = Nothing
            For Each item In cmbAreaFilter.Items
                Dim filterOption = TryCast(item, UrlAreaFilterOption)
                If filterOption IsNot Nothing AndAlso String.Equals(filterOption.AreaId, areaId, StringComparison.OrdinalIgnoreCase) Then
                    areaOption = filterOption
                    Exit For
                End If
            Next

            ' If no option matches, for example because the area id was removed, the first item is
            ' used. TryCast yields Nothing if that item isn't a UrlAreaFilterOption, which clears
            ' the selection. An empty item list also leaves areaOption Nothing.
            If areaOption Is Nothing AndAlso cmbAreaFilter.Items.Count > 0 Then
                areaOption = TryCast(cmbAreaFilter.Items(0), UrlAreaFilterOption)
            End If

            cmbAreaFilter.SelectedItem = areaOption
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    Private Sub btnManageStructure_Click(sender As Object, e As RoutedEventArgs)

        ' Unsaved editor changes must be settled first, because the steps below refresh every
        ' entry and the structure controls. A False result aborts without touching the vault.
        If Not TryResolvePendingEditorChanges("Bereiche oder Kategorien verwaltest") Then
            Return
        End If

        If _currentVault Is Nothing Then
            Return
        End If

        ' Copies are taken before the dialog runs, because the dialog is handed the live vault
        ' lists. These snapshots hold the state before the dialog, and the merge compares against
        ' them to find definitions the user removed.
        Dim previousAreasSnapshot = _currentVault.Areas.Select(Function(areaDefinition) CloneArea(areaDefinition)).ToList()
        Dim previousCategoriesSnapshot = _currentVault.Categories.Select(Function(categoryDefinition) CloneCategory(categoryDefinition)).ToList()

        Dim dialog As New VaultStructureManagerWindow(_currentVault.Areas, _currentVault.Categories, BuildAreaUsageCounts(), BuildCategoryUsageCounts()) With {
            .Owner = Window.GetWindow(Me)
        }

        ' ShowDialog returns Nullable(Of Boolean). If the result is False or Nothing, the method
        ' returns with the vault unchanged.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If

        ' One timestamp is shared by the three structure steps, so every definition changed by
        ' this edit carries the same UpdatedAtUtc.
        Dim structureChangedAtUtc = DateTime.UtcNow
        _currentVault.Areas = MergeStructureAreasWithInactiveDefinitions(previousAreasSnapshot, dialog.ResultAreas, structureChangedAtUtc)
        _currentVault.Categories = MergeStructureCategoriesWithInactiveDefinitions(previousCategoriesSnapshot, dialog.ResultCategories, structureChangedAtUtc)
        ' This must run after the area merge, so that areas the user removed, which are now
        ' inactive, also switch off their categories.
        DeactivateCategoriesOfInactiveAreas(_currentVault.Areas, _currentVault.Categories, structureChangedAtUtc)

        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New NotesVaultSettingsPayload()
        End If

        ' A preferred filter pointing at a missing or inactive area is cleared, and a blank id is
        ' left as it is. A Nothing id is treated as empty here, so the check is skipped for it.
        Dim currentPreferredAreaId = If(_currentVault.Settings.PreferredAreaFilterId, String.Empty).Trim()
        Dim preferredArea = FindAreaById(currentPreferredAreaId)
        If Not String.IsNullOrWhiteSpace(currentPreferredAreaId) AndAlso
               (preferredArea Is Nothing OrElse Not preferredArea.IsActive) Then
            _currentVault.Settings.PreferredAreaFilterId = String.Empty
        End If

        ' Entries get their area and category names first, then the structure controls and the
        ' entry view are rebuilt from them.
        RefreshEntryDefinitionsAfterStructureChange()
        RefreshStructureControlsPreservingEditor()
        RefreshEntryView()

        Dim saveError As String = Nothing
        ' By this point the in-memory structure has already changed, so a failed save passes the
        ' error to RestorePersistedVaultAfterFailure and skips the success status.
        If Not SaveVaultFile(saveError) Then
            RestorePersistedVaultAfterFailure("Bereiche und Kategorien konnten nicht gespeichert werden: " & saveError)
            Return
        End If

        SetStatus("Bereiche und Kategorien wurden gespeichert.")
    End Sub

    ''' <summary>
    ''' Dialog areas with a non-blank Id are cloned in dialog order. Each previous area whose
    ''' trimmed Id the dialog did not return is then appended as an inactive clone, with ids
    ''' compared case-insensitively. Example: previous A (active), B (active), C (inactive); the
    ''' dialog returns a and D. Result: a, D, then B inactive with UpdatedAtUtc = changedAtUtc, then
    ''' C inactive with its old UpdatedAtUtc. A definition is never dropped here, only deactivated.
    ''' </summary>
    Friend Shared Function MergeStructureAreasWithInactiveDefinitions(previousAreas As IEnumerable(Of VaultAreaDefinition), dialogAreas As IEnumerable(Of VaultAreaDefinition), changedAtUtc As DateTime) As List(Of VaultAreaDefinition)
        Dim mergedAreas As New List(Of VaultAreaDefinition)()
        Dim submittedAreaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If dialogAreas IsNot Nothing Then
            For Each areaDefinition In dialogAreas
                If areaDefinition Is Nothing OrElse String.IsNullOrWhiteSpace(areaDefinition.Id) Then
                    Continue For
                End If

                Dim clonedArea As VaultAreaDefinition = CloneArea(areaDefinition)
                mergedAreas.Add(clonedArea)
                ' Duplicate dialog ids are all kept in mergedAreas; the set only records which ids
                ' were submitted.
                submittedAreaIds.Add(clonedArea.Id.Trim())
            Next
        End If

        If previousAreas IsNot Nothing Then
            For Each existingArea In previousAreas
                If existingArea Is Nothing OrElse String.IsNullOrWhiteSpace(existingArea.Id) OrElse submittedAreaIds.Contains(existingArea.Id.Trim()) Then
                    Continue For
                End If

                Dim preservedArea As VaultAreaDefinition = CloneArea(existingArea)
                preservedArea.IsActive = False
                ' Only an area that goes from active to inactive gets the new timestamp. One that
                ' was already inactive keeps its UpdatedAtUtc.
                If existingArea.IsActive Then
                    preservedArea.UpdatedAtUtc = changedAtUtc
                End If
                mergedAreas.Add(preservedArea)
            Next
        End If

        Return mergedAreas
    End Function

    ''' <summary>
    ''' Categories are merged the same way as areas: dialog categories first, then previous
    ''' categories missing from the dialog, appended as inactive. Only those that were active get
    ''' changedAtUtc.
    ''' </summary>
    Friend Shared Function MergeStructureCategoriesWithInactiveDefinitions(previousCategories As IEnumerable(Of VaultCategoryDefinition), dialogCategories As IEnumerable(Of VaultCategoryDefinition), changedAtUtc As DateTime) As List(Of VaultCategoryDefinition)
        Dim mergedCategories As New List(Of VaultCategoryDefinition)()
        Dim submittedCategoryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If dialogCategories IsNot Nothing Then
            For Each categoryDefinition In dialogCategories
                If categoryDefinition Is Nothing OrElse String.IsNullOrWhiteSpace(categoryDefinition.Id) Then
                    Continue For
                End If

                Dim clonedCategory As VaultCategoryDefinition = CloneCategory(categoryDefinition)
                mergedCategories.Add(clonedCategory)
                submittedCategoryIds.Add(clonedCategory.Id.Trim())
            Next
        End If

        If previousCategories IsNot Nothing Then
            For Each existingCategory In previousCategories
                If existingCategory Is Nothing OrElse String.IsNullOrWhiteSpace(existingCategory.Id) OrElse submittedCategoryIds.Contains(existingCategory.Id.Trim()) Then
                    Continue For
                End If

                Dim preservedCategory As VaultCategoryDefinition = CloneCategory(existingCategory)
                preservedCategory.IsActive = False
                If existingCategory.IsActive Then
                    preservedCategory.UpdatedAtUtc = changedAtUtc
                End If
                mergedCategories.Add(preservedCategory)
            Next
        End If

        Return mergedCategories
    End Function

    ''' <summary>
    ''' Changes the given categories in place. Each active category whose trimmed AreaId isn't the
    ''' Id of an active area is switched off and stamped with changedAtUtc. A category with a blank
    ''' AreaId is left alone, and a Nothing area list means no area counts as active. Example: area
    ''' X is active and Y inactive; of c1 under X, c2 under Y and c3 under an unknown Z, c2 and c3
    ''' are deactivated.
    ''' </summary>
    Friend Shared Sub DeactivateCategoriesOfInactiveAreas(areas As IEnumerable(Of VaultAreaDefinition), categories As IEnumerable(Of VaultCategoryDefinition), changedAtUtc As DateTime)
        If categories Is Nothing Then
            Return
        End If

        Dim activeAreaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If areas IsNot Nothing Then
            For Each areaDefinition In areas
                If areaDefinition Is Nothing OrElse Not areaDefinition.IsActive OrElse String.IsNullOrWhiteSpace(areaDefinition.Id) Then
                    Continue For
                End If

                activeAreaIds.Add(areaDefinition.Id.Trim())
            Next
        End If

        For Each categoryDefinition In categories
            If categoryDefinition Is Nothing OrElse Not categoryDefinition.IsActive OrElse
                   String.IsNullOrWhiteSpace(categoryDefinition.AreaId) OrElse
                   activeAreaIds.Contains(categoryDefinition.AreaId.Trim()) Then
                Continue For
            End If

            categoryDefinition.IsActive = False
            categoryDefinition.UpdatedAtUtc = changedAtUtc
        Next
    End Sub

    ''' <summary>
    ''' Counts entries per AreaId, ignoring case and skipping Nothing entries and blank ids. The key
    ''' kept is the first spelling met. Ids are not trimmed here, so " A" and "A" are counted apart.
    ''' The result goes to the structure dialog.
    ''' </summary>
    Private Function BuildAreaUsageCounts() As Dictionary(Of String, Integer)

        Return _entries _
            .Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.AreaId)) _
            .GroupBy(Function(e) e.AreaId, StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Count(), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Counts entries per CategoryId with the same rules as the area counts.
    ''' </summary>
    Private Function BuildCategoryUsageCounts() As Dictionary(Of String, Integer)

        Return _entries _
            .Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.CategoryId)) _
            .GroupBy(Function(e) e.CategoryId, StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Count(), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' For each entry, a found area or category copies its Name into Scope or Category and clears
    ''' the missing flag. If none is found, the flag is set only when the entry has an id, and the
    ''' old Scope or Category text stays as it was.
    ''' </summary>
    Private Sub RefreshEntryDefinitionsAfterStructureChange()
        For Each entry In _entries
            Dim area = FindAreaById(entry.AreaId)
            If area Is Nothing Then
                entry.IsAreaMissing = Not String.IsNullOrWhiteSpace(entry.AreaId)
            Else
                entry.Scope = area.Name
                entry.IsAreaMissing = False
            End If

            ' A category that belongs to an area other than the entry's counts as not found, so
            ' the entry is flagged as missing its category instead of taking that category's name.
            Dim category = FindCategoryById(entry.CategoryId)
            If category IsNot Nothing AndAlso
               Not String.Equals(category.AreaId, entry.AreaId, StringComparison.OrdinalIgnoreCase) Then
                category = Nothing
            End If
            If category Is Nothing Then
                entry.IsCategoryMissing = Not String.IsNullOrWhiteSpace(entry.CategoryId)
            Else
                entry.Category = category.Name
                entry.IsCategoryMissing = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new object field by field, so the snapshots and merged lists hold separate
    ''' instances from the dialog and vault lists. Nothing maps to Nothing.
    ''' </summary>
    Private Shared Function CloneArea(area As VaultAreaDefinition) As VaultAreaDefinition
        If area Is Nothing Then
            Return Nothing
        End If

        Return New VaultAreaDefinition With {
            .Id = area.Id,
            .Name = area.Name,
            .IsActive = area.IsActive,
            .SortOrder = area.SortOrder,
            .CreatedAtUtc = area.CreatedAtUtc,
            .UpdatedAtUtc = area.UpdatedAtUtc
        }
    End Function

    Private Shared Function CloneCategory(category As VaultCategoryDefinition) As VaultCategoryDefinition
        If category Is Nothing Then
            Return Nothing
        End If

        Return New VaultCategoryDefinition With {
            .Id = category.Id,
            .AreaId = category.AreaId,
            .Name = category.Name,
            .IsActive = category.IsActive,
            .SortOrder = category.SortOrder,
            .CreatedAtUtc = category.CreatedAtUtc,
            .UpdatedAtUtc = category.UpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' A Nothing ItemType is replaced with NotesVaultItemType in the copy.
    ''' </summary>
    Private Shared Function CloneTombstone(tombstone As VaultItemTombstonePayload) As VaultItemTombstonePayload
        If tombstone Is Nothing Then
            Return Nothing
        End If

        Return New VaultItemTombstonePayload With {
            .Id = tombstone.Id,
            .ItemType = If(tombstone.ItemType, NotesVaultItemType),
            .DeletedAtUtc = tombstone.DeletedAtUtc,
            .SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' Accepts Nothing, in which case the copy gets an empty PreferredAreaFilterId. Only this one
    ''' setting is carried over.
    ''' </summary>
    Private Shared Function CloneVaultSettings(settings As NotesVaultSettingsPayload) As NotesVaultSettingsPayload
        Return New NotesVaultSettingsPayload With {
            .PreferredAreaFilterId = If(settings?.PreferredAreaFilterId, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Id is the entry Guid in "D" form, the same form that RemoveTombstone matches on.
    ''' SourceUpdatedAtUtc records the entry's last update, and entry must not be Nothing.
    ''' </summary>
    Private Shared Function CreateTombstoneFromEntry(entry As NotesEntry, deletedAtUtc As DateTime) As VaultItemTombstonePayload
        Return New VaultItemTombstonePayload With {
            .Id = entry.Id.ToString("D"),
            .ItemType = NotesVaultItemType,
            .DeletedAtUtc = deletedAtUtc,
            .SourceUpdatedAtUtc = entry.UpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' Looks up a notes tombstone by Id, ignoring case. A new one is stored as a clone. An existing
    ''' one is overwritten only when the incoming DeletedAtUtc is the same or later, so an older
    ''' deletion time never replaces a newer one. Example: existing 10:00; an incoming 09:00 is
    ''' ignored, while an incoming 11:00 replaces both times.
    ''' </summary>
    Private Sub AddOrUpdateTombstone(tombstone As VaultItemTombstonePayload)
        If tombstone Is Nothing Then
            Return
        End If

        Dim existing = _tombstones.FirstOrDefault(Function(item) String.Equals(item.Id, tombstone.Id, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.ItemType, NotesVaultItemType, StringComparison.OrdinalIgnoreCase))
        If existing Is Nothing Then
            _tombstones.Add(CloneTombstone(tombstone))
        ElseIf tombstone.DeletedAtUtc >= existing.DeletedAtUtc Then
            existing.ItemType = NotesVaultItemType
            existing.DeletedAtUtc = tombstone.DeletedAtUtc
            existing.SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
        End If
    End Sub

    ''' <summary>
    ''' Removes every notes tombstone for this entry; tombstones of other item types with the same
    ''' Id stay.
    ''' </summary>
    Private Sub RemoveTombstone(entryId As Guid)
        _tombstones.RemoveAll(Function(item) String.Equals(item.Id, entryId.ToString("D"), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.ItemType, NotesVaultItemType, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Checks run in order: the preference gate first, with its reason shown as the status, then
    ''' the profile data and the running flag, then the storage setup and key bytes. Only after all
    ''' pass is the running flag raised and the target remembered for a later close-time sync.
    ''' </summary>
    Private Sub BeginInitialOnlineSync(profilePayload As ProfilePayload)
        Dim skipReason As String = Nothing
        If Not ShouldSyncOnOpen(skipReason) Then
            If Not String.IsNullOrWhiteSpace(skipReason) Then
                SetStatus(skipReason)
            End If
            Return
        End If

        ' These returns are silent, and a sync already in progress makes this call do nothing
        ' instead of queueing it.
        If profilePayload Is Nothing OrElse profilePayload.Storage Is Nothing OrElse profilePayload.Notes Is Nothing OrElse _isSyncRunning Then
            Return
        End If

        Dim storage As StorageSettings = CloneStorageSettings(profilePayload.Storage)
        If Not HasOnlineStorageConfigured(storage) Then
            SetStatus("Online-Synchronisierung nicht ausgeführt: Online-Speicher ist nicht vollständig eingerichtet.")
            Return
        End If

        Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(profilePayload.Notes)
        Dim localFilePath As String = _vaultFilePath
        Dim rootSecretBytes As Byte() = SessionManager.GetDefaultFilePasswordBytes()
        If rootSecretBytes Is Nothing OrElse rootSecretBytes.Length = 0 Then
            Return
        End If

        ' The flag is set before the sync call, so a second start sees a sync running; nothing in
        ' this method clears it again.
        _isSyncRunning = True
        UpdateActionState()
        RememberSyncTarget(SessionManager.CurrentProfilePath, localFilePath, onlineFileName)

        ExecuteOnlineSyncAsync(storage, onlineFileName, localFilePath, rootSecretBytes, "Online-Synchronisierung beim Öffnen")
    End Sub

    ''' <summary>
    ''' The Should* gates share one pattern: UseOnlineStorage must be on, plus the preference for
    ''' that trigger, if there is one. Only the open and manual gates fill skipReason. The
    ''' after-save and on-close gates return False with skipReason left Nothing, so those paths skip
    ''' without a status message.
    ''' </summary>
    Private Function ShouldSyncOnOpen(ByRef skipReason As String) As Boolean
        skipReason = Nothing

        If Not _preferences.UseOnlineStorage Then
            skipReason = "Online-Speicher ist für Notizen deaktiviert."
            Return False
        End If

        If Not _preferences.SyncOnOpen Then
            skipReason = "Online-Synchronisierung beim Öffnen ist deaktiviert."
            Return False
        End If

        Return True
    End Function

    Private Function ShouldSyncAfterSave(ByRef skipReason As String) As Boolean
        skipReason = Nothing

        If Not _preferences.UseOnlineStorage Then
            Return False
        End If

        If Not _preferences.SyncAfterSave Then
            Return False
        End If

        Return True
    End Function

    Private Function ShouldSyncManual(ByRef skipReason As String) As Boolean
        skipReason = Nothing

        If Not _preferences.UseOnlineStorage Then
            skipReason = "Online-Speicher ist für Notizen deaktiviert."
            Return False
        End If

        Return True
    End Function

    Private Function ShouldSyncOnClose(ByRef skipReason As String) As Boolean
        skipReason = Nothing

        If Not _preferences.UseOnlineStorage Then
            Return False
        End If

        If Not _preferences.SyncOnClose Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' If a sync is already running, a save does not start a second one; it sets
    ''' _pendingSyncAfterSave instead.
    ''' </summary>
    Private Sub BeginOnlineSyncAfterSave()
        Dim skipReason As String = Nothing
        If Not ShouldSyncAfterSave(skipReason) Then
            Return
        End If

        If _isSyncRunning Then
            _pendingSyncAfterSave = True
            Return
        End If

        RunConfiguredOnlineSyncAsync("Online-Synchronisierung nach Speichern", False)
    End Sub

    ''' <summary>
    ''' Loads the profile with a copy of the root secret, sets Notes.VaultId to the trimmed id and
    ''' saves the profile. Only after the save succeeds is _vaultId updated, so memory does not take
    ''' an id the profile file failed to store. The secret copy is zeroed in Finally on every path,
    ''' including the early returns.
    ''' </summary>
    Private Function UpdateProfileVaultIdAfterOnlineAdoption(newVaultId As String, ByRef failureReason As String) As Boolean
        failureReason = Nothing

        If String.IsNullOrWhiteSpace(newVaultId) Then
            failureReason = "Online-Tresor-ID fehlt."
            Return False
        End If

        Dim rootSecretBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing

        Try
            rootSecretBytes = SessionManager.GetRootSecretCopy()
            If rootSecretBytes Is Nothing OrElse rootSecretBytes.Length = 0 Then
                failureReason = "Profil-Schlüssel ist nicht verfügbar."
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretBytes, payload, failureReason) Then
                Return False
            End If

            ' A profile without a Notes section gets one, so the id can be stored.
            If payload.Notes Is Nothing Then
                payload.Notes = New NotesSettingsPayload()
            End If

            payload.Notes.VaultId = newVaultId.Trim()

            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretBytes, payload, failureReason) Then
                Return False
            End If

            _vaultId = newVaultId.Trim()
            Return True
        Finally
            SecureZeroSafe(rootSecretBytes)
        End Try
    End Function

    ''' <summary>
    ''' _suppressInitialOnlineSync stays raised while the vault is unloaded and loaded again from
    ''' the active profile, and Finally lowers it even if loading throws. IsEnabled is set back to
    ''' True before the load.
    ''' </summary>
    Private Sub ReloadVaultAfterOnlineSync(statusMessage As String)
        Try
            _suppressInitialOnlineSync = True

            UnloadVaultFromMemory()
            Me.IsEnabled = True
            LoadVaultFromActiveProfile()
            SetStatus(statusMessage)
        Finally
            _suppressInitialOnlineSync = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs a close-time sync at most once, and synchronously. Preferences are reloaded from the
    ''' profile file before the gate. The vault file and online name fall back to the last
    ''' remembered target, and the call blocks on the result. Exceptions inside the Try become a
    ''' status message.
    ''' </summary>
    Public Sub SyncOnlineOnCloseIfRequired(reasonText As String)

        If _syncOnCloseAttempted OrElse _isSyncRunning OrElse Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return
        End If

        Dim rootSecretBytes As Byte() = Nothing
        Dim defaultPasswordBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecretBytes = SessionManager.GetRootSecretCopy()
            If rootSecretBytes Is Nothing OrElse rootSecretBytes.Length = 0 Then
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretBytes, payload, failureReason) Then
                Return
            End If

            ' Applied before the gate, so ShouldSyncOnClose reads the preferences stored in the
            ' profile file.
            ApplyPreferences(payload.NotesPreferences)

            Dim skipReason As String = Nothing
            If Not ShouldSyncOnClose(skipReason) Then
                Return
            End If

            If payload.Storage Is Nothing OrElse payload.Notes Is Nothing Then
                Return
            End If

            Dim storage As StorageSettings = CloneStorageSettings(payload.Storage)
            If Not HasOnlineStorageConfigured(storage) Then
                Return
            End If

            ' When _vaultFilePath or the configured online name is blank, the values remembered at
            ' the last sync start are used.
            Dim localFilePath As String = GetBestKnownVaultFilePath()
            Dim onlineFileName As String = GetBestKnownOnlineFileName(payload.Notes)
            If String.IsNullOrWhiteSpace(localFilePath) OrElse Not File.Exists(localFilePath) OrElse String.IsNullOrWhiteSpace(onlineFileName) Then
                Return
            End If

            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                Return
            End If

            ' The flag is set only after every precondition passes, so an earlier silent return
            ' leaves a later call free to try again. Once it is set, no further close-time sync
            ' runs.
            _syncOnCloseAttempted = True
            SetStatus("Online-Synchronisierung beim Schließen wird ausgeführt …")

            ' Blocks the calling thread until the sync finishes, so the close path knows the
            ' outcome before it continues.
            Dim syncResult As NotesVaultOnlineSyncResult = NotesVaultOnlineSyncService.SyncOnlineVaultAsync(storage, onlineFileName, localFilePath, defaultPasswordBytes).GetAwaiter().GetResult()

            ' Only a successful sync clears _hasUnsyncedOnlineChanges; a vault id mismatch or any
            ' other failure leaves it as it was.
            If syncResult IsNot Nothing AndAlso syncResult.Success Then
                _hasUnsyncedOnlineChanges = False
                SetStatus(If(String.IsNullOrWhiteSpace(syncResult.Message), "Online-Synchronisierung beim Schließen erfolgreich.", syncResult.Message))
            ElseIf syncResult IsNot Nothing AndAlso syncResult.IsVaultIdMismatch Then
                SetStatus("Online-Synchronisierung beim Schließen abgebrochen: Der Konflikt der Tresor-IDs muss im Notizen-Modul entschieden werden.")
            Else
                SetStatus("Online-Synchronisierung beim Schließen fehlgeschlagen: " & If(syncResult?.Message, "Kein Ergebnis."))
            End If
        Catch ex As Exception
            SetStatus("Online-Synchronisierung beim Schließen fehlgeschlagen: " & ex.Message)
        Finally
            ' Both secret buffers are zeroed on every exit from the Try, including early returns
            ' and exceptions.
            SecureZeroSafe(rootSecretBytes)
            SecureZeroSafe(defaultPasswordBytes)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is stored as an empty string, so the fallbacks below return a string rather than
    ''' Nothing.
    ''' </summary>
    Private Sub RememberSyncTarget(profilePath As String, localFilePath As String, onlineFileName As String)
        _lastKnownSyncProfilePath = If(profilePath, String.Empty)
        _lastKnownSyncVaultFilePath = If(localFilePath, String.Empty)
        _lastKnownSyncOnlineFileName = If(onlineFileName, String.Empty)
    End Sub

    ''' <summary>
    ''' Uses the live vault path, or the last remembered sync path when the live one is blank.
    ''' </summary>
    Private Function GetBestKnownVaultFilePath() As String
        If Not String.IsNullOrWhiteSpace(_vaultFilePath) Then
            Return _vaultFilePath
        End If

        Return _lastKnownSyncVaultFilePath
    End Function

    ''' <summary>
    ''' Uses the configured online file name, or the one remembered at the last sync start when the
    ''' configured name is blank.
    ''' </summary>
    Private Function GetBestKnownOnlineFileName(settings As NotesSettingsPayload) As String
        Dim configuredFileName As String = GetConfiguredOnlineVaultFileName(settings)
        If Not String.IsNullOrWhiteSpace(configuredFileName) Then
            Return configuredFileName
        End If

        Return _lastKnownSyncOnlineFileName
    End Function

End Class
