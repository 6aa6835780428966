' Keeps one editor panel in step with a URL entry and with the vault's area and category
' definitions. LoadEditor and ClearEditor fill the controls while _isLoadingEditor is set, so the
' change handlers do not mark the editor dirty. User edits go through MarkEditorDirty, which sets
' _hasUnsavedEditorChanges and recomputes which buttons are enabled. WriteEditorToEntry copies the
' controls back into an entry, turning typed area and category names into existing definitions or
' new ones added to _currentVault. The combo boxes are rebuilt from active, sorted definitions
' while _isLoadingStructureControls is set, and a category list always belongs to a single area
' id.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models

Partial Public Class UrlView
    Inherits UserControl

    ''' <summary>
    ''' The tombstone for the entry's Id is removed before the entry is reinserted, so the vault
    ''' that gets saved holds the entry as live again.
    ''' </summary>
    Private Sub RestoreDeletedEntry(deletedEntry As UrlEntry, deletedIndex As Integer)
        RemoveTombstone(deletedEntry.Id)

        deletedEntry.UpdatedAtUtc = DateTime.UtcNow
        ' The old index is clamped to 0..Count. For example, deletedIndex 7 with 5 remaining
        ' entries inserts at 5, the end, and a negative index inserts at 0.
        _entries.Insert(Math.Max(0, Math.Min(deletedIndex, _entries.Count)), deletedEntry)

        Dim saveError As String = Nothing
        ' On a failed save the entry stays restored in memory and the editor is marked dirty, so
        ' leaving the editor later prompts the user and a save can be retried.
        If Not SaveVaultFile(saveError) Then
            RefreshEntryView()
            lstUrls.SelectedItem = deletedEntry
            LoadEditor(deletedEntry)
            SetEditorDirty(True)
            SetStatus("URL-Eintrag wurde wiederhergestellt, konnte aber nicht gespeichert werden: " & saveError)
            Return
        End If

        RefreshEntryView()
        lstUrls.SelectedItem = deletedEntry
        LoadEditor(deletedEntry)
        SetEditorDirty(False)
        SetStatus("URL-Eintrag wiederhergestellt und verschlüsselt gespeichert.")
    End Sub

    ''' <summary>
    ''' A Nothing entry leaves the editor as it is. The flag is reset in Finally, so an exception
    ''' cannot leave the dirty tracking switched off.
    ''' </summary>
    Private Sub LoadEditor(entry As UrlEntry)
        If entry Is Nothing Then
            Return
        End If

        _isLoadingEditor = True
        Try
            _currentEntry = entry
            txtTitle.Text = entry.Title
            ' Setting the area raises cmbScope_SelectionChanged, which clears the category. The
            ' category list is therefore rebuilt for the entry's area and the category set only
            ' afterwards.
            SetAreaComboValue(entry.AreaId, entry.Scope)
            RefreshCategoryEditorItems(entry.AreaId)
            SetCategoryComboValue(entry.CategoryId, entry.Category)
            txtUrl.Text = entry.Url
            txtNote.Text = entry.GetNoteText()
            UpdateDateDisplay(entry)
            SetEditorDirty(False)
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without touching the entry when no area can be resolved. Resolving can add new
    ''' area or category definitions to _currentVault before the entry itself changes.
    ''' </summary>
    Private Function WriteEditorToEntry(entry As UrlEntry, isNew As Boolean) As Boolean
        Dim area As VaultAreaDefinition = Nothing
        If Not TryResolveEditorArea(entry, area) Then
            Return False
        End If

        Dim category As VaultCategoryDefinition = Nothing
        If Not TryResolveEditorCategory(entry, area, category) Then
            Return False
        End If

        Dim now = DateTime.UtcNow
        ' The creation time is stamped only for new entries or ones never stamped (MinValue).
        ' Because both stamps share one now, a new entry gets equal created and updated times.
        If isNew OrElse entry.CreatedAtUtc = DateTime.MinValue Then
            entry.CreatedAtUtc = now
        End If

        entry.Title = txtTitle.Text.Trim()
        entry.AreaId = If(area Is Nothing, String.Empty, area.Id)
        entry.Scope = If(area Is Nothing, String.Empty, area.Name)
        ' The missing flags are cleared because the entry now points at definitions that were just
        ' resolved.
        entry.IsAreaMissing = False
        ' With no category resolved, the entry stores empty strings for both the category id and
        ' name.
        entry.CategoryId = If(category Is Nothing, String.Empty, category.Id)
        entry.Category = If(category Is Nothing, String.Empty, category.Name)
        entry.IsCategoryMissing = False
        entry.Url = txtUrl.Text.Trim()
        entry.SetNoteText(txtNote.Text)
        entry.UpdatedAtUtc = now
        Return True
    End Function

    ''' <summary>
    ''' Resets the editor to a blank new entry with no current entry. The default area is
    ''' preselected when one exists, and the category is always left empty.
    ''' </summary>
    Private Sub ClearEditor()
        _isLoadingEditor = True
        Try
            _currentEntry = Nothing
            txtTitle.Clear()
            txtUrl.Clear()
            txtNote.Clear()
            Dim defaultArea = GetDefaultEditorArea()
            If defaultArea Is Nothing Then
                cmbScope.SelectedItem = Nothing
                cmbScope.Text = String.Empty
                RefreshCategoryEditorItems(String.Empty)
            Else
                SetAreaComboValue(defaultArea.Id, defaultArea.Name)
                RefreshCategoryEditorItems(defaultArea.Id)
            End If
            cmbCategory.SelectedItem = Nothing
            cmbCategory.Text = String.Empty
            txtCreated.Text = "Nicht gespeichert"
            txtUpdated.Text = String.Empty
            SetEditorDirty(False)
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' Times are stored in UTC and shown in local time with a fixed pattern. For example, 14:05 UTC
    ''' is shown in a UTC+1 zone as "15:05".
    ''' </summary>
    Private Sub UpdateDateDisplay(entry As UrlEntry)
        If entry Is Nothing Then
            txtCreated.Text = "Nicht gespeichert"
            txtUpdated.Text = String.Empty
            Return
        End If

        txtCreated.Text = "Erstellt: " & entry.CreatedAtUtc.ToLocalTime().ToString("dd.MM.yyyy HH:mm")
        txtUpdated.Text = "Geändert: " & entry.UpdatedAtUtc.ToLocalTime().ToString("dd.MM.yyyy HH:mm")
    End Sub

    Private Sub EditorField_TextChanged(sender As Object, e As TextChangedEventArgs)
        MarkEditorDirty()
    End Sub

    Private Sub EditorComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Typing into an editable combo box need not change its selection, so losing focus also
    ''' re-checks the dirty state.
    ''' </summary>
    Private Sub EditorCombo_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Programmatic loads are ignored. A new entry whose text fields are all blank stays clean, so
    ''' clearing what was typed returns the editor to the clean state.
    ''' </summary>
    Private Sub MarkEditorDirty()
        If _isLoadingEditor OrElse _isLoadingStructureControls Then
            Return
        End If

        SetEditorDirty(Not IsEmptyNewEntryEditor())
    End Sub

    ''' <summary>
    ''' Combo box values are not considered here. Picking only an area or category in an empty new
    ''' editor does not count as a change.
    ''' </summary>
    Private Function IsEmptyNewEntryEditor() As Boolean
        Return _currentEntry Is Nothing AndAlso
               String.IsNullOrWhiteSpace(txtTitle.Text) AndAlso
               String.IsNullOrWhiteSpace(txtUrl.Text) AndAlso
               String.IsNullOrWhiteSpace(txtNote.Text)
    End Function

    ''' <summary>
    ''' Every change of the dirty flag also refreshes the button states.
    ''' </summary>
    Private Sub SetEditorDirty(isDirty As Boolean)
        _hasUnsavedEditorChanges = isDirty
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' A running vault save or sync disables all of these buttons. Duplicate and delete need a
    ''' current entry, and the browser button needs non-blank URL text. The Save button does not
    ''' depend on the dirty flag.
    ''' </summary>
    Private Sub UpdateActionState()
        Dim isBusy = _isSavingVault OrElse _isSyncRunning
        btnSaveEntry.IsEnabled = Not isBusy
        btnDuplicateEntry.IsEnabled = Not isBusy AndAlso _currentEntry IsNot Nothing
        btnDeleteEntry.IsEnabled = Not isBusy AndAlso _currentEntry IsNot Nothing
        btnOpenPrivateBrowser.IsEnabled = Not isBusy AndAlso txtUrl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtUrl.Text)
        btnManualOnlineSync.IsEnabled = Not isBusy AndAlso _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage
        btnCleanupDeleteHistory.IsEnabled = Not isBusy
    End Sub

    ''' <summary>
    ''' Returns True when nothing is pending or a prompt is already open, so a nested call during
    ''' SaveCurrentEntry does not show a second dialog. actionDescription completes a German
    ''' sentence, so callers pass a clause such as "den URL-Speicher verlässt".
    ''' </summary>
    Private Function TryResolvePendingEditorChanges(actionDescription As String) As Boolean
        If Not _hasUnsavedEditorChanges OrElse _isResolvingPendingChanges Then
            Return True
        End If

        _isResolvingPendingChanges = True
        Try
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Owner = Window.GetWindow(Me),
                .Title = "Ungespeicherter URL-Eintrag",
                .Message = "Der aktuelle URL-Eintrag enthält ungespeicherte Änderungen, bevor du " & actionDescription & ".",
                .Details = "Du kannst die Änderungen jetzt speichern, verwerfen oder im Editor bleiben.",
                .DialogType = HeimdallDialogType.Question,
                .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                    New HeimdallDialogButtonDefinition("Speichern", HeimdallDialogResult.Yes),
                    New HeimdallDialogButtonDefinition("Verwerfen", HeimdallDialogResult.No),
                    New HeimdallDialogButtonDefinition("Im Editor bleiben", HeimdallDialogResult.Cancel)
                },
                .DefaultResult = HeimdallDialogResult.Yes,
                .CancelResult = HeimdallDialogResult.Cancel
            })

            ' A missing response counts the same as staying in the editor.
            If response Is Nothing Then
                Return False
            End If

            Select Case response.Result
                Case HeimdallDialogResult.Yes
                    ' A failed save returns False, so the caller's action is blocked.
                    Return SaveCurrentEntry()
                Case HeimdallDialogResult.No
                    ' Discard only clears the flag. The edited text stays in the controls until
                    ' the caller loads or clears the editor.
                    SetEditorDirty(False)
                    Return True
                Case Else
                    Return False
            End Select
        Finally
            _isResolvingPendingChanges = False
        End Try
    End Function

    ''' <summary>
    ''' Lets the host window ask before it closes the view or navigates away from it.
    ''' </summary>
    Public Function CanCloseOrNavigateAway() As Boolean
        Return TryResolvePendingEditorChanges("den URL-Speicher verlässt")
    End Function

    ''' <summary>
    ''' The shown count comes from enumerating the filtered view, and the total is _entries.Count.
    ''' For example, 3 matching entries out of 10 gives "3 von 10 URL-Einträgen angezeigt."
    ''' </summary>
    Private Sub UpdateListStatus()
        If txtListStatus Is Nothing Then
            Return
        End If

        Dim shown = 0
        If _entriesView IsNot Nothing Then
            For Each item In _entriesView
                shown += 1
            Next
        End If

        txtListStatus.Text = shown.ToString(CultureInfo.InvariantCulture) & " von " & _entries.Count.ToString(CultureInfo.InvariantCulture) & " URL-Einträgen angezeigt."
    End Sub

    Private Sub RefreshEntryView()
        If _entriesView IsNot Nothing Then
            ' Refresh applies the view's filter again before the count is taken, so the status
            ' matches the visible list.
            _entriesView.Refresh()
        End If
        UpdateListStatus()
    End Sub

    ''' <summary>
    ''' Missing Areas, Categories and Settings are replaced with empty instances before the combo
    ''' boxes are built. A missing preferred filter id becomes empty, which selects the "Alle"
    ''' option.
    ''' </summary>
    Private Sub InitializeStructureFromCurrentVault()
        If _currentVault Is Nothing Then
            Return
        End If

        If _currentVault.Areas Is Nothing Then
            _currentVault.Areas = New List(Of VaultAreaDefinition)()
        End If
        If _currentVault.Categories Is Nothing Then
            _currentVault.Categories = New List(Of VaultCategoryDefinition)()
        End If
        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New UrlVaultSettingsPayload()
        End If

        _persistedAreaFilterId = If(_currentVault.Settings.PreferredAreaFilterId, String.Empty).Trim()
        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        ' The filter is selected only after its items exist.
        SelectAreaFilter(_persistedAreaFilterId)
    End Sub

    ''' <summary>
    ''' Clearing the items drops the combo selections, so the editor's values are captured first.
    ''' With a current entry, its stored area and category are restored instead of unsaved combo
    ''' edits. For a new entry only the typed text survives, and the category list is built for an
    ''' empty area id.
    ''' </summary>
    Private Sub RefreshStructureControlsPreservingEditor()
        Dim currentAreaId As String = If(_currentEntry?.AreaId, String.Empty)
        Dim currentAreaName As String = If(_currentEntry?.Scope, GetComboBoxText(cmbScope))
        Dim currentCategoryId As String = If(_currentEntry?.CategoryId, String.Empty)
        Dim currentCategoryName As String = If(_currentEntry?.Category, GetComboBoxText(cmbCategory))

        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        SelectAreaFilter(_persistedAreaFilterId)
        SetAreaComboValue(currentAreaId, currentAreaName)
        RefreshCategoryEditorItems(currentAreaId)
        SetCategoryComboValue(currentCategoryId, currentCategoryName)
    End Sub

    Private Sub RefreshAreaEditorItems()
        ' The flag makes cmbScope_SelectionChanged and MarkEditorDirty ignore the clearing and
        ' refilling.
        _isLoadingStructureControls = True
        Try
            cmbScope.Items.Clear()
            For Each area In GetActiveAreas()
                cmbScope.Items.Add(area)
            Next
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    Private Sub RefreshAreaFilterItems()
        _isLoadingStructureControls = True
        Try
            cmbAreaFilter.Items.Clear()
            ' The empty id stands for "all areas" and always comes first.
            cmbAreaFilter.Items.Add(New UrlAreaFilterOption(String.Empty, "Alle"))
            For Each area In GetActiveAreas()
                cmbAreaFilter.Items.Add(New UrlAreaFilterOption(area.Id, area.Name))
            Next
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' An empty or unknown areaId yields only categories whose AreaId matches that same value.
    ''' </summary>
    Private Sub RefreshCategoryEditorItems(areaId As String)
        _isLoadingStructureControls = True
        Try
            cmbCategory.Items.Clear()
            For Each category In GetActiveCategories(areaId)
                cmbCategory.Items.Add(category)
            Next
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Null and inactive areas are skipped. The rest are ordered by SortOrder and then by name,
    ''' ignoring case; two areas both at SortOrder 1 named "beta" and "Alpha" come out as Alpha,
    ''' beta.
    ''' </summary>
    Private Function GetActiveAreas() As List(Of VaultAreaDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing Then
            Return New List(Of VaultAreaDefinition)()
        End If

        Return _currentVault.Areas _
            .Where(Function(a) a IsNot Nothing AndAlso a.IsActive) _
            .OrderBy(Function(a) a.SortOrder) _
            .ThenBy(Function(a) a.Name, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' The area id match ignores case with ordinal comparison, and the ordering follows the same
    ''' rules as GetActiveAreas.
    ''' </summary>
    Private Function GetActiveCategories(areaId As String) As List(Of VaultCategoryDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing Then
            Return New List(Of VaultCategoryDefinition)()
        End If

        Return _currentVault.Categories _
            .Where(Function(c) c IsNot Nothing AndAlso c.IsActive AndAlso String.Equals(c.AreaId, areaId, StringComparison.OrdinalIgnoreCase)) _
            .OrderBy(Function(c) c.SortOrder) _
            .ThenBy(Function(c) c.Name, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Unlike the Get methods, these lookups also return inactive definitions. A blank key returns
    ''' Nothing.
    ''' </summary>
    Private Function FindAreaById(areaId As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaId) Then
            Return Nothing
        End If

        Return _currentVault.Areas.FirstOrDefault(Function(a) a IsNot Nothing AndAlso String.Equals(a.Id, areaId, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindAreaByName(areaName As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaName) Then
            Return Nothing
        End If

        Return _currentVault.Areas.FirstOrDefault(Function(a) a IsNot Nothing AndAlso String.Equals(a.Name, areaName, StringComparison.CurrentCultureIgnoreCase))
    End Function

    Private Function FindCategoryById(categoryId As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(categoryId) Then
            Return Nothing
        End If

        Return _currentVault.Categories.FirstOrDefault(Function(c) c IsNot Nothing AndAlso String.Equals(c.Id, categoryId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The name is looked up only within the given area, so the same category name can exist
    ''' separately in two areas.
    ''' </summary>
    Private Function FindCategoryByName(areaId As String, categoryName As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(categoryName) Then
            Return Nothing
        End If

        Return _currentVault.Categories.FirstOrDefault(Function(c) c IsNot Nothing AndAlso
            String.Equals(c.AreaId, areaId, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(c.Name, categoryName, StringComparison.CurrentCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' The area is resolved in this order: the selected item, then an existing area matching the
    ''' typed name (inactive ones included), then a newly created area, then the default area. Only
    ''' when all four give nothing does it report the problem and focus the combo box.
    ''' </summary>
    Private Function TryResolveEditorArea(entry As UrlEntry, ByRef area As VaultAreaDefinition) As Boolean
        area = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        Dim typedAreaName = GetComboBoxText(cmbScope)

        If area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(typedAreaName) Then
            area = FindAreaByName(typedAreaName)
        End If

        If area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(typedAreaName) Then
            area = CreateAreaDefinition(typedAreaName)
        End If

        If area Is Nothing Then
            area = GetDefaultEditorArea()
        End If

        If area Is Nothing Then
            SetStatus("Bitte einen Bereich auswählen oder anlegen.")
            cmbScope.Focus()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A selected category from another area is dropped. Typed text is matched or created within
    ''' the resolved area. This always returns True, and with no selection and no text the category
    ''' is Nothing.
    ''' </summary>
    Private Function TryResolveEditorCategory(entry As UrlEntry, area As VaultAreaDefinition, ByRef category As VaultCategoryDefinition) As Boolean
        category = TryCast(cmbCategory.SelectedItem, VaultCategoryDefinition)
        Dim typedCategoryName = GetComboBoxText(cmbCategory)
        If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, area.Id, StringComparison.OrdinalIgnoreCase) Then
            category = Nothing
        End If

        If category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(typedCategoryName) Then
            category = FindCategoryByName(area.Id, typedCategoryName)
        End If

        If category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(typedCategoryName) Then
            category = CreateCategoryDefinition(area.Id, typedCategoryName)
        End If

        Return True
    End Function

    ''' <summary>
    ''' An existing area with the same name, ignoring case, is returned instead of a duplicate. The
    ''' new SortOrder is one past the highest over all areas, inactive ones included; orders 0, 2
    ''' and 5 give 6. _currentVault and its Areas list must not be Nothing here.
    ''' </summary>
    Private Function CreateAreaDefinition(areaName As String) As VaultAreaDefinition
        Dim cleanName = If(areaName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(cleanName) Then
            Return Nothing
        End If

        Dim existing = FindAreaByName(cleanName)
        If existing IsNot Nothing Then
            Return existing
        End If

        Dim now = DateTime.UtcNow
        Dim area As New VaultAreaDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .Name = cleanName,
            .IsActive = True,
            .SortOrder = If(_currentVault.Areas.Count = 0, 0, _currentVault.Areas.Max(Function(a) a.SortOrder) + 1),
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }
        _currentVault.Areas.Add(area)
        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        ' Rebuilding the items dropped the filter selection, so the persisted filter is selected
        ' again.
        SelectAreaFilter(_persistedAreaFilterId)
        ' Without the flag, selecting the new area would run cmbScope_SelectionChanged and wipe
        ' the typed category text that TryResolveEditorCategory reads next.
        _isLoadingStructureControls = True
        Try
            SetAreaComboValue(area.Id, area.Name)
        Finally
            _isLoadingStructureControls = False
        End Try

        Return area
    End Function

    ''' <summary>
    ''' SortOrder is one past the highest among active categories of the same area only. For
    ''' siblings at 0 and 3, the new category gets 4. _currentVault.Categories must not be Nothing.
    ''' </summary>
    Private Function CreateCategoryDefinition(areaId As String, categoryName As String) As VaultCategoryDefinition
        Dim cleanName = If(categoryName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(cleanName) Then
            Return Nothing
        End If

        Dim existing = FindCategoryByName(areaId, cleanName)
        If existing IsNot Nothing Then
            Return existing
        End If

        Dim siblings = GetActiveCategories(areaId)
        Dim now = DateTime.UtcNow
        Dim category As New VaultCategoryDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .AreaId = areaId,
            .Name = cleanName,
            .IsActive = True,
            .SortOrder = If(siblings.Count = 0, 0, siblings.Max(Function(c) c.SortOrder) + 1),
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }
        _currentVault.Categories.Add(category)
        ' The list is rebuilt first so the new definition exists as an item before it is selected.
        RefreshCategoryEditorItems(areaId)
        SetCategoryComboValue(category.Id, category.Name)

        Return category
    End Function

    ''' <summary>
    ''' A category belongs to one area, so changing the area by hand rebuilds the category list and
    ''' clears the old category.
    ''' </summary>
    Private Sub cmbScope_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoadingStructureControls Then
            Return
        End If

        Dim selectedArea = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        Dim areaId = If(selectedArea Is Nothing, String.Empty, selectedArea.Id)
        RefreshCategoryEditorItems(areaId)
        cmbCategory.SelectedItem = Nothing
        cmbCategory.Text = String.Empty
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' The list is rebuilt on every opening, so it follows an area name typed since the last
    ''' selection. An unknown name gives the list for an empty area id.
    ''' </summary>
    Private Sub cmbCategory_DropDownOpened(sender As Object, e As EventArgs)
        Dim selectedArea = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        If selectedArea Is Nothing Then
            selectedArea = FindAreaByName(GetComboBoxText(cmbScope))
        End If

        RefreshCategoryEditorItems(If(selectedArea Is Nothing, String.Empty, selectedArea.Id))
    End Sub

    ''' <summary>
    ''' Editable boxes report their typed text, others the selected item's ToString. The result is
    ''' trimmed and never Nothing.
    ''' </summary>
    Private Shared Function GetComboBoxText(comboBox As ComboBox) As String
        If comboBox Is Nothing Then
            Return String.Empty
        End If

        If comboBox.IsEditable Then
            Return If(comboBox.Text, String.Empty).Trim()
        End If

        Return If(comboBox.SelectedItem?.ToString(), String.Empty).Trim()
    End Function

    ''' <summary>
    ''' A known id selects its definition and shows its current name. An unknown id leaves no
    ''' selection but keeps the given name as text, so an entry whose area no longer resolves still
    ''' shows its stored name.
    ''' </summary>
    Private Sub SetAreaComboValue(areaId As String, areaName As String)
        Dim area = FindAreaById(areaId)
        If area IsNot Nothing Then
            cmbScope.SelectedItem = area
            cmbScope.Text = area.Name
            Return
        End If

        cmbScope.SelectedItem = Nothing
        cmbScope.Text = If(areaName, String.Empty)
    End Sub

End Class
