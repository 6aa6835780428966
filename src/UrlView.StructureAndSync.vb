' Manages the vault's areas and categories and decides when and how an online sync of the URL
' vault starts. The structure dialog flow snapshots the current definitions and shows the dialog
' with per-id entry counts. It then merges the result so that dropped definitions stay as inactive
' records and deactivates categories whose area is no longer active. After that it clears a
' preferred area filter that no longer points to an active area, refreshes entry names and missing
' flags, and saves. Deleted entries are tracked as tombstones keyed by the entry Guid, one per id,
' keeping the latest deletion. Sync starts are gated by preference checks and by `_isSyncRunning`,
' which blocks a second run from starting while one is active.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class UrlView
    Inherits UserControl

    ' ========== Kategorie- und Bereichssteuerung ==========
    Private Sub SetCategoryComboValue(categoryId As String, categoryName As String)

        ' Resolves the id to a definition. If it is found, the combo selects it and shows its
        ' current name. Otherwise the selection is cleared and the stored name is shown as plain
        ' text, with Nothing becoming an empty string, so an entry whose category is unknown still
        ' displays what it had.
        Dim category = FindCategoryById(categoryId)
        If category IsNot Nothing Then
            cmbCategory.SelectedItem = category
            cmbCategory.Text = category.Name
        Else
            cmbCategory.SelectedItem = Nothing
            cmbCategory.Text = If(categoryName, String.Empty)
        End If
    End Sub


    ''' <summary>
    ''' Prefers the area chosen in the area filter, but only while it is active. Otherwise it falls
    ''' back to the first active area, and returns Nothing when there is none. Example: with the
    ''' filter on an inactive area B and active areas A and C, the result is whichever of A and C
    ''' `GetActiveAreas` lists first.
    ''' </summary>
    Private Function GetDefaultEditorArea() As VaultAreaDefinition
        Dim selectedAreaFilterId = GetSelectedAreaFilterId()
        Dim selectedArea = FindAreaById(selectedAreaFilterId)
        If selectedArea IsNot Nothing AndAlso selectedArea.IsActive Then
            Return selectedArea
        End If

        Return GetActiveAreas().FirstOrDefault()
    End Function

    Private Function GetSelectedAreaFilterId() As String
        ' Yields an empty string when nothing is selected or when the selected item is not a
        ' `UrlAreaFilterOption`.
        Dim selectedOption = TryCast(cmbAreaFilter.SelectedItem, UrlAreaFilterOption)
        If selectedOption IsNot Nothing Then
            Return selectedOption.AreaId
        End If

        Return String.Empty
    End Function

    Private Sub SelectAreaFilter(areaId As String)
        ' Marks the selection change as programmatic while it runs. The Finally block clears the
        ' flag again even if assigning `SelectedItem` throws.
        _isLoadingStructureControls = True
        Try
            Dim selectedOption As UrlAreaFilterOption = Nothing
            For Each item As Object In cmbAreaFilter.Items
                Dim filterOption = TryCast(item, UrlAreaFilterOption)
                ' Ids match case-insensitively and the first match wins.
                If filterOption IsNot Nothing AndAlso String.Equals(filterOption.AreaId, areaId, StringComparison.OrdinalIgnoreCase) Then
                    selectedOption = filterOption
                    Exit For
                End If
            Next

            ' An unknown id falls back to the first item. If that item is not a filter option,
            ' TryCast yields Nothing and the selection is cleared. With an empty item list the
            ' selection is also set to Nothing.
            If selectedOption Is Nothing AndAlso cmbAreaFilter.Items.Count > 0 Then
                selectedOption = TryCast(cmbAreaFilter.Items(0), UrlAreaFilterOption)
            End If

            cmbAreaFilter.SelectedItem = selectedOption
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    Private Sub btnManageStructure_Click(sender As Object, e As RoutedEventArgs)
        ' Unresolved editor changes abort the whole action before anything else is read.
        If Not TryResolvePendingEditorChanges("Bereiche oder Kategorien verwaltest") Then
            Return
        End If

        If _currentVault Is Nothing Then
            Return
        End If

        ' Snapshots are cloned before the dialog opens. The merge therefore compares against the
        ' state before editing, whatever the dialog does with the lists it is given.
        Dim previousAreas = _currentVault.Areas.Select(Function(areaDefinition) CloneArea(areaDefinition)).ToList()
        Dim previousCategories = _currentVault.Categories.Select(Function(categoryDefinition) CloneCategory(categoryDefinition)).ToList()

        Dim dialog As New VaultStructureManagerWindow(
            _currentVault.Areas,
            _currentVault.Categories,
            BuildAreaUsageCounts(),
            BuildCategoryUsageCounts()) With {
            .Owner = Window.GetWindow(Me)
        }

        Dim result = dialog.ShowDialog()
        ' `ShowDialog` returns a nullable Boolean. Only an explicit True applies the result, while
        ' False or Nothing (cancelled or closed) changes nothing.
        If result = True Then
            ' One timestamp is shared by both merges and the cascade, so every definition touched
            ' by this edit carries the same `UpdatedAtUtc`.
            Dim structureChangedAtUtc = DateTime.UtcNow
            _currentVault.Areas = MergeStructureAreasWithInactiveDefinitions(previousAreas, dialog.ResultAreas, structureChangedAtUtc)
            _currentVault.Categories = MergeStructureCategoriesWithInactiveDefinitions(previousCategories, dialog.ResultCategories, structureChangedAtUtc)
            ' This must run after both merges, because it reads the merged areas' active flags. A
            ' category under an area that the dialog removed therefore becomes inactive too.
            DeactivateCategoriesOfInactiveAreas(_currentVault.Areas, _currentVault.Categories, structureChangedAtUtc)
            If _currentVault.Settings Is Nothing Then
                _currentVault.Settings = New UrlVaultSettingsPayload()
            End If

            ' A blank preference is left alone. A non-blank one is cleared when its area is
            ' missing or inactive, so the filter does not default to a hidden area.
            Dim preferredAreaFilterId = If(_currentVault.Settings.PreferredAreaFilterId, String.Empty).Trim()
            Dim preferredArea = FindAreaById(preferredAreaFilterId)
            If Not String.IsNullOrWhiteSpace(preferredAreaFilterId) Then
                If preferredArea Is Nothing OrElse Not preferredArea.IsActive Then
                    _currentVault.Settings.PreferredAreaFilterId = String.Empty
                End If
            End If
            ' Entry names are refreshed first, then the structure controls and then the entry
            ' view, so both show the new area and category names.
            RefreshEntryDefinitionsAfterStructureChange()
            RefreshStructureControlsPreservingEditor()
            RefreshEntryView()

            Dim errorMessage As String = Nothing
            ' The changes are already applied in memory at this point. On a failed save,
            ' `RestorePersistedVaultAfterFailure` is called with the error text, and the method
            ' returns before the success status is set.
            If Not SaveVaultFile(errorMessage) Then
                RestorePersistedVaultAfterFailure("Bereiche und Kategorien konnten nicht gespeichert werden: " & errorMessage)
                Return
            End If

            SetStatus("Bereiche und Kategorien wurden gespeichert.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the result from the dialog's areas first, in their order and as clones, skipping null
    ''' items and blank ids. It then appends every previous area whose trimmed id the dialog no
    ''' longer returns, cloned and set inactive. Its `UpdatedAtUtc` is stamped only if it was active
    ''' before. Example: previous A (active), B (active), C (inactive) and dialog result A give A,
    ''' then B inactive with the new time, then C inactive with its old time.
    ''' </summary>
    Private Shared Function MergeStructureAreasWithInactiveDefinitions(
        previousAreas As IEnumerable(Of VaultAreaDefinition),
        dialogAreas As IEnumerable(Of VaultAreaDefinition),
        changedAtUtc As DateTime) As List(Of VaultAreaDefinition)

        Dim mergedAreas As New List(Of VaultAreaDefinition)()
        ' Ids are compared trimmed and case-insensitively, so a previous id " a " counts as
        ' present when the dialog returns "A".
        Dim visibleIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If dialogAreas IsNot Nothing Then
            For Each area In dialogAreas
                If area Is Nothing OrElse String.IsNullOrWhiteSpace(area.Id) Then
                    Continue For
                End If

                Dim clonedArea = CloneArea(area)
                mergedAreas.Add(clonedArea)
                visibleIds.Add(clonedArea.Id.Trim())
            Next
        End If

        If previousAreas IsNot Nothing Then
            For Each area In previousAreas
                If area Is Nothing OrElse String.IsNullOrWhiteSpace(area.Id) OrElse visibleIds.Contains(area.Id.Trim()) Then
                    Continue For
                End If

                Dim inactiveArea = CloneArea(area)
                inactiveArea.IsActive = False
                If area.IsActive Then
                    inactiveArea.UpdatedAtUtc = changedAtUtc
                End If

                mergedAreas.Add(inactiveArea)
            Next
        End If

        Return mergedAreas
    End Function

    ''' <summary>
    ''' Follows the same rules as the area merge: dialog categories are kept as clones in order, and
    ''' dropped previous categories are appended inactive, stamped only if they were active before.
    ''' </summary>
    Private Shared Function MergeStructureCategoriesWithInactiveDefinitions(
        previousCategories As IEnumerable(Of VaultCategoryDefinition),
        dialogCategories As IEnumerable(Of VaultCategoryDefinition),
        changedAtUtc As DateTime) As List(Of VaultCategoryDefinition)

        Dim mergedCategories As New List(Of VaultCategoryDefinition)()
        Dim visibleIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If dialogCategories IsNot Nothing Then
            For Each category In dialogCategories
                If category Is Nothing OrElse String.IsNullOrWhiteSpace(category.Id) Then
                    Continue For
                End If

                Dim clonedCategory = CloneCategory(category)
                mergedCategories.Add(clonedCategory)
                visibleIds.Add(clonedCategory.Id.Trim())
            Next
        End If

        If previousCategories IsNot Nothing Then
            For Each category In previousCategories
                If category Is Nothing OrElse String.IsNullOrWhiteSpace(category.Id) OrElse visibleIds.Contains(category.Id.Trim()) Then
                    Continue For
                End If

                Dim inactiveCategory = CloneCategory(category)
                inactiveCategory.IsActive = False
                If category.IsActive Then
                    inactiveCategory.UpdatedAtUtc = changedAtUtc
                End If

                mergedCategories.Add(inactiveCategory)
            Next
        End If

        Return mergedCategories
    End Function

    ''' <summary>
    ''' Mutates the given category objects in place. An active category whose trimmed `AreaId` is
    ''' not among the active area ids is deactivated and stamped. Categories with a blank `AreaId`
    ''' are never touched. If `areas` is Nothing, the set stays empty, so every active category with
    ''' an area id is deactivated.
    ''' </summary>
    Private Shared Sub DeactivateCategoriesOfInactiveAreas(
        areas As IEnumerable(Of VaultAreaDefinition),
        categories As IEnumerable(Of VaultCategoryDefinition),
        changedAtUtc As DateTime)

        If categories Is Nothing Then
            Return
        End If

        Dim activeAreaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If areas IsNot Nothing Then
            For Each area In areas
                If area IsNot Nothing AndAlso area.IsActive AndAlso Not String.IsNullOrWhiteSpace(area.Id) Then
                    activeAreaIds.Add(area.Id.Trim())
                End If
            Next
        End If

        For Each category In categories
            If category IsNot Nothing AndAlso category.IsActive AndAlso Not String.IsNullOrWhiteSpace(category.AreaId) AndAlso
               Not activeAreaIds.Contains(category.AreaId.Trim()) Then
                category.IsActive = False
                category.UpdatedAtUtc = changedAtUtc
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts entries per area id case-insensitively and excludes blank ids. Each key keeps the
    ''' spelling of the first entry in its group. Example: ids "a", "A", "b" give {"a": 2, "b": 1}.
    ''' </summary>
    Private Function BuildAreaUsageCounts() As Dictionary(Of String, Integer)
        Return _entries _
            .Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.AreaId)) _
            .GroupBy(Function(e) e.AreaId, StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Count(), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Follows the same counting rule as above, grouped by category id instead of area id.
    ''' </summary>
    Private Function BuildCategoryUsageCounts() As Dictionary(Of String, Integer)
        Return _entries _
            .Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.CategoryId)) _
            .GroupBy(Function(e) e.CategoryId, StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Count(), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' When an area or category cannot be resolved, the entry's `Scope` or `Category` text is left
    ''' unchanged. It is flagged missing only if it actually carries an id, so entries without an id
    ''' are never marked missing.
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

            Dim category = FindCategoryById(entry.CategoryId)
            ' A category must belong to the entry's own area, compared case-insensitively but
            ' untrimmed. Example: category c1 under area A, referenced by an entry in area B, is
            ' treated as absent, and `IsCategoryMissing` becomes True.
            If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, entry.AreaId, StringComparison.OrdinalIgnoreCase) Then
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
    ''' Returns Nothing for Nothing. Otherwise it copies each listed field into a new instance, so
    ''' the merged lists hold their own objects and no instance from the snapshot or the dialog.
    ''' </summary>
    Private Shared Function CloneArea(area As VaultAreaDefinition) As VaultAreaDefinition
        If area Is Nothing Then
            Return Nothing
        End If

        Return New VaultAreaDefinition() With {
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

        Return New VaultCategoryDefinition() With {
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
    ''' A tombstone without an `ItemType` gets `UrlVaultItemType` in the copy.
    ''' </summary>
    Private Shared Function CloneTombstone(tombstone As VaultItemTombstonePayload) As VaultItemTombstonePayload
        If tombstone Is Nothing Then
            Return Nothing
        End If

        Return New VaultItemTombstonePayload() With {
            .Id = tombstone.Id,
            .ItemType = If(tombstone.ItemType, UrlVaultItemType),
            .DeletedAtUtc = tombstone.DeletedAtUtc,
            .SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' Always returns a new instance, even for Nothing input. A missing preferred id becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function CloneVaultSettings(settings As UrlVaultSettingsPayload) As UrlVaultSettingsPayload
        Return New UrlVaultSettingsPayload() With {
            .PreferredAreaFilterId = If(settings?.PreferredAreaFilterId, String.Empty)
        }
    End Function

    Private Shared Function CreateTombstoneFromEntry(entry As UrlEntry, deletedAtUtc As DateTime) As VaultItemTombstonePayload
        ' The id uses the Guid "D" format, the same format `RemoveTombstone` builds for its
        ' comparison. `SourceUpdatedAtUtc` keeps the entry's last update time as of the deletion.
        Return New VaultItemTombstonePayload() With {
            .Id = entry.Id.ToString("D"),
            .ItemType = UrlVaultItemType,
            .DeletedAtUtc = deletedAtUtc,
            .SourceUpdatedAtUtc = entry.UpdatedAtUtc
        }
    End Function

    ''' <summary>
    ''' Keeps at most one tombstone per id, matched case-insensitively. A new id adds a clone, so
    ''' later changes to the caller's object do not reach the list. An existing tombstone is
    ''' overwritten only by an equal or later `DeletedAtUtc`, so an older deletion never moves it
    ''' backwards. Example: a stored time of 10:00 with an incoming 09:00 leaves it unchanged.
    ''' </summary>
    Private Sub AddOrUpdateTombstone(tombstone As VaultItemTombstonePayload)
        If tombstone Is Nothing Then
            Return
        End If

        Dim existingTombstone = _tombstones.FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Id, tombstone.Id, StringComparison.OrdinalIgnoreCase))
        If existingTombstone Is Nothing Then
            _tombstones.Add(CloneTombstone(tombstone))
            Return
        End If

        If tombstone.DeletedAtUtc >= existingTombstone.DeletedAtUtc Then
            existingTombstone.ItemType = UrlVaultItemType
            existingTombstone.DeletedAtUtc = tombstone.DeletedAtUtc
            existingTombstone.SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
        End If
    End Sub

    Private Sub RemoveTombstone(entryId As Guid)
        ' Removes every tombstone for this entry id, not just the first one.
        _tombstones.RemoveAll(Function(item) item IsNot Nothing AndAlso String.Equals(item.Id, entryId.ToString("D"), StringComparison.OrdinalIgnoreCase))
    End Sub

    Private Sub BeginInitialOnlineSync(profilePayload As ProfilePayload)
        Dim skipReason As String = Nothing
        ' The checks run in this order: preferences (with a visible reason), then payload parts
        ' and a running sync (silent), then storage configuration (with a status), then the root
        ' secret (silent).
        If Not ShouldSyncOnOpen(skipReason) Then
            If Not String.IsNullOrWhiteSpace(skipReason) Then
                SetStatus(skipReason)
            End If
            Return
        End If

        If profilePayload Is Nothing OrElse profilePayload.Storage Is Nothing OrElse profilePayload.Urls Is Nothing OrElse _isSyncRunning Then
            Return
        End If

        Dim storageSettings = CloneStorageSettings(profilePayload.Storage)
        If Not HasOnlineStorageConfigured(storageSettings) Then
            SetStatus("Online-Synchronisierung nicht ausgeführt: Online-Speicher ist nicht vollständig eingerichtet.")
            Return
        End If

        Dim remoteFileName = GetConfiguredOnlineVaultFileName(profilePayload.Urls)
        Dim localVaultFilePath = _vaultFilePath
        Dim rootSecret = SessionManager.GetDefaultFilePasswordBytes()
        ' A missing or empty secret stops the sync without any status message.
        If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
            Return
        End If

        ' The flag is set and the action state refreshed before the sync is launched. Any start
        ' attempt after this point, including an after-save request, sees a sync in progress.
        _isSyncRunning = True
        UpdateActionState()
        RememberSyncTarget(SessionManager.CurrentProfilePath, localVaultFilePath, remoteFileName)
        ExecuteOnlineSyncAsync(storageSettings, remoteFileName, localVaultFilePath, rootSecret, "Online-Synchronisierung beim Öffnen")
    End Sub

    ''' <summary>
    ''' Both the open and the manual checks give a skip reason that callers can show. The after-save
    ''' and close checks return False silently, leaving the reason as Nothing.
    ''' </summary>
    Private Function ShouldSyncOnOpen(ByRef skipReason As String) As Boolean
        skipReason = Nothing
        If Not _preferences.UseOnlineStorage Then
            skipReason = "Online-Speicher ist für den URL-Speicher deaktiviert."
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

    ''' <summary>
    ''' A manual sync only requires online storage to be enabled. No sync-timing preference is
    ''' consulted.
    ''' </summary>
    Private Function ShouldSyncManual(ByRef skipReason As String) As Boolean
        skipReason = Nothing
        If Not _preferences.UseOnlineStorage Then
            skipReason = "Online-Speicher ist für den URL-Speicher deaktiviert."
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

    Private Sub BeginOnlineSyncAfterSave()
        Dim skipReason As String = Nothing
        If Not ShouldSyncAfterSave(skipReason) Then
            Return
        End If

        ' While a sync runs, the request is recorded in `_pendingSyncAfterSave` instead of
        ' starting a second run at the same time.
        If _isSyncRunning Then
            _pendingSyncAfterSave = True
            Return
        End If

        RunConfiguredOnlineSyncAsync("Online-Synchronisierung nach Speichern", False)
    End Sub

    ''' <summary>
    ''' Loads the profile with a copy of the root secret, creating `Urls` if it is absent, and
    ''' writes the trimmed vault id. `_vaultId` is updated only after the save succeeds, so memory
    ''' never holds an id the file lacks. The Finally block zeroes the secret copy on every path,
    ''' including the early returns.
    ''' </summary>
    Private Function UpdateProfileVaultIdAfterOnlineAdoption(newVaultId As String, ByRef failureReason As String) As Boolean
        failureReason = Nothing
        If String.IsNullOrWhiteSpace(newVaultId) Then
            failureReason = "Online-Tresor-ID fehlt."
            Return False
        End If

        Dim rootSecretCopy As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Try
            rootSecretCopy = SessionManager.GetRootSecretCopy()
            If rootSecretCopy Is Nothing OrElse rootSecretCopy.Length = 0 Then
                failureReason = "Profil-Schlüssel ist nicht verfügbar."
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretCopy, payload, failureReason) Then
                Return False
            End If

            If payload.Urls Is Nothing Then
                payload.Urls = New UrlSettingsPayload()
            End If

            payload.Urls.VaultId = newVaultId.Trim()

            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecretCopy, payload, failureReason) Then
                Return False
            End If

            _vaultId = newVaultId.Trim()
            Return True
        Finally
            SecureZeroSafe(rootSecretCopy)
        End Try
    End Function

    Private Sub ReloadVaultAfterOnlineSync(statusMessage As String)
        Try
            ' The suppression flag is active only for the unload and reload, and Finally clears it
            ' even if loading throws. `IsEnabled` is restored before loading, so the view is
            ' usable again after the reload.
            _suppressInitialOnlineSync = True
            UnloadVaultFromMemory()
            Me.IsEnabled = True
            LoadVaultFromActiveProfile()
            SetStatus(statusMessage)
        Finally
            _suppressInitialOnlineSync = False
        End Try
    End Sub
End Class
