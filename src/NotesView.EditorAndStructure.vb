' Manages the note editor: it copies the title, content, area and category fields into a
' NotesEntry, tracks whether unsaved changes exist, and keeps the area and category combo boxes in
' step with the current vault's definition lists. When a typed area or category name matches no
' existing definition, a new one is created in the vault, and the combo boxes are rebuilt. The
' _isLoadingEditor and _isLoadingStructureControls flags are raised while code fills controls, so
' the resulting change events neither mark the editor dirty nor reset the category combo. Area
' resolution always runs before category resolution because category lookups and creation are
' scoped by the area id.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models

Partial Public Class NotesView
    Inherits UserControl

    ''' <summary>
    ''' Returns False and leaves the entry untouched only when no area can be resolved. Category
    ''' resolution never fails, so an entry may end up with empty category fields. Resolving can
    ''' already add a new area or category to the vault lists before anything is saved.
    ''' </summary>
    Private Function WriteEditorToEntry(entry As NotesEntry, isNew As Boolean) As Boolean
        Dim area As VaultAreaDefinition = Nothing
        Dim category As VaultCategoryDefinition = Nothing

        If Not TryResolveEditorArea(entry, area) Then
            Return False
        End If

        If Not TryResolveEditorCategory(entry, area, category) Then
            Return False
        End If

        ' One timestamp is used for both fields, so a newly written entry gets identical created
        ' and updated times.
        Dim now = DateTime.UtcNow
        ' CreatedAtUtc is kept for existing entries and is only set for new ones or ones that
        ' still hold the default MinValue.
        If isNew OrElse entry.CreatedAtUtc = DateTime.MinValue Then
            entry.CreatedAtUtc = now
        End If

        entry.Title = txtTitle.Text.Trim()
        entry.AreaId = If(area Is Nothing, String.Empty, area.Id)
        entry.Scope = If(area Is Nothing, String.Empty, area.Name)
        ' The missing flags are cleared because area and category now come from definitions
        ' resolved or created in the current vault.
        entry.IsAreaMissing = False
        entry.CategoryId = If(category Is Nothing, String.Empty, category.Id)
        entry.Category = If(category Is Nothing, String.Empty, category.Name)
        entry.IsCategoryMissing = False
        entry.SetContentText(txtContent.Text)
        entry.UpdatedAtUtc = now
        Return True
    End Function

    ''' <summary>
    ''' Resets the editor to the new-entry state. The loading flag stops the TextChanged and
    ''' SelectionChanged events raised by Clear and by combo assignment from marking the editor
    ''' dirty, and Finally resets the flag even if a step throws.
    ''' </summary>
    Private Sub ClearEditor()
        _isLoadingEditor = True

        Try
            _currentEntry = Nothing

            txtTitle.Clear()
            txtContent.Clear()
            ' Pre-selects the area chosen in the list filter when it is active, otherwise the
            ' first active area, so a new note starts in the area being viewed.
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
            ' Clearing the dirty flag also refreshes the buttons; with _currentEntry now Nothing,
            ' duplicate and delete become disabled.
            SetEditorDirty(False)
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' Stored times are UTC and are converted to local time for display in a day.month.year
    ''' hour:minute pattern.
    ''' </summary>
    Private Sub UpdateDateDisplay(entry As NotesEntry)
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
    ''' Typing into an editable combo box does not always raise a selection change, so losing focus
    ''' is treated as a possible edit too.
    ''' </summary>
    Private Sub EditorCombo_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Events raised while code fills controls are ignored. A new entry whose title and content are
    ''' both blank counts as clean, so typing text and deleting it again clears the dirty state.
    ''' </summary>
    Private Sub MarkEditorDirty()
        If _isLoadingEditor OrElse _isLoadingStructureControls Then
            Return
        End If

        SetEditorDirty(Not IsEmptyNewEntryEditor())
    End Sub

    ''' <summary>
    ''' Only title and content are checked; a new entry with just an area or category chosen still
    ''' counts as empty.
    ''' </summary>
    Private Function IsEmptyNewEntryEditor() As Boolean
        If _currentEntry IsNot Nothing Then
            Return False
        End If

        Return String.IsNullOrWhiteSpace(txtTitle.Text) AndAlso String.IsNullOrWhiteSpace(txtContent.Text)
    End Function

    Private Sub SetEditorDirty(isDirty As Boolean)
        _hasUnsavedEditorChanges = isDirty
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Saving or syncing disables every action button. Duplicate and delete also need a loaded
    ''' entry, and manual sync additionally needs preferences with online storage enabled. The dirty
    ''' flag plays no part in enabling buttons.
    ''' </summary>
    Private Sub UpdateActionState()
        Dim isBusy = _isSavingVault OrElse _isSyncRunning

        btnSaveEntry.IsEnabled = Not isBusy
        btnDuplicateEntry.IsEnabled = Not isBusy AndAlso _currentEntry IsNot Nothing
        btnDeleteEntry.IsEnabled = Not isBusy AndAlso _currentEntry IsNot Nothing
        btnManualOnlineSync.IsEnabled = Not isBusy AndAlso _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage
        btnCleanupDeleteHistory.IsEnabled = Not isBusy
    End Sub

    ''' <summary>
    ''' Returns True when the caller may go ahead with its action. The guard flag lets nested calls
    ''' raised while the dialog is open pass straight through instead of opening a second prompt.
    ''' actionDescription is spliced into a German sentence after "bevor du", so it must fit
    ''' grammatically there.
    ''' </summary>
    Private Function TryResolvePendingEditorChanges(actionDescription As String) As Boolean
        If Not _hasUnsavedEditorChanges OrElse _isResolvingPendingChanges Then
            Return True
        End If

        _isResolvingPendingChanges = True
        Try
            Dim result = HeimdallDialogService.Show(New HeimdallDialogOptions With {
                .Owner = Window.GetWindow(Me),
                .Title = "Ungespeicherte Notiz",
                .Message = "Die aktuelle Notiz enthält ungespeicherte Änderungen, bevor du " & actionDescription & ".",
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

            ' A dialog closed without a result is handled like "stay in editor" and blocks the
            ' action.
            If result Is Nothing Then
                Return False
            End If

            Select Case result.Result
                Case HeimdallDialogResult.Yes
                    ' Proceeding depends on the save succeeding; a failed save keeps the user in
                    ' the editor.
                    Return SaveCurrentEntry()
                Case HeimdallDialogResult.No
                    ' Discarding only clears the flag; the editor fields keep their text until the
                    ' caller loads something else.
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
    ''' Lets the hosting window ask before closing or switching modules; False means the user chose
    ''' to stay.
    ''' </summary>
    Public Function CanCloseOrNavigateAway() As Boolean
        Return TryResolvePendingEditorChanges("das Notizen-Modul verlässt")
    End Function

    ''' <summary>
    ''' Counts the visible entries by enumerating the collection view, since the view exposes no
    ''' count. For example, with a filter matching 3 of 10 entries the text reads "3 von 10 Notizen
    ''' angezeigt." The method returns early while the status text block is Nothing.
    ''' </summary>
    Private Sub UpdateListStatus()
        If txtListStatus Is Nothing Then
            Return
        End If

        Dim visibleCount = 0
        If _entriesView IsNot Nothing Then
            For Each _entry In _entriesView
                visibleCount += 1
            Next
        End If

        txtListStatus.Text = visibleCount.ToString(CultureInfo.InvariantCulture) & " von " & _entries.Count.ToString(CultureInfo.InvariantCulture) & " Notizen angezeigt."
    End Sub

    ''' <summary>
    ''' Refresh re-applies the view's filter and sorting before the count is taken.
    ''' </summary>
    Private Sub RefreshEntryView()
        _entriesView?.Refresh()
        UpdateListStatus()
    End Sub

    ''' <summary>
    ''' Replaces null area, category and settings objects with empty ones, because later code such
    ''' as CreateAreaDefinition calls Count, Max and Add on these lists without checking. A missing
    ''' preferred filter id becomes empty, which selects the "Alle" option.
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
            _currentVault.Settings = New NotesVaultSettingsPayload()
        End If

        _persistedAreaFilterId = If(_currentVault.Settings.PreferredAreaFilterId, String.Empty).Trim()
        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        SelectAreaFilter(_persistedAreaFilterId)
    End Sub

    ''' <summary>
    ''' The current selection is captured first because rebuilding the combo items drops the
    ''' selected objects. For a loaded entry, its stored area and category are restored. Without
    ''' one, the ids are empty, so only the typed combo text is put back.
    ''' </summary>
    Private Sub RefreshStructureControlsPreservingEditor()
        Dim selectedAreaId = If(_currentEntry?.AreaId, String.Empty)
        Dim selectedAreaName = If(_currentEntry?.Scope, GetComboBoxText(cmbScope))
        Dim selectedCategoryId = If(_currentEntry?.CategoryId, String.Empty)
        Dim selectedCategoryName = If(_currentEntry?.Category, GetComboBoxText(cmbCategory))

        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        SelectAreaFilter(_persistedAreaFilterId)
        SetAreaComboValue(selectedAreaId, selectedAreaName)
        RefreshCategoryEditorItems(selectedAreaId)
        SetCategoryComboValue(selectedCategoryId, selectedCategoryName)
    End Sub

    ''' <summary>
    ''' The flag keeps the selection change caused by Items.Clear from reaching
    ''' cmbScope_SelectionChanged, which would otherwise clear the category and mark the editor
    ''' dirty.
    ''' </summary>
    Private Sub RefreshAreaEditorItems()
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
            ' The leading option with an empty id means no area filter; GetSelectedAreaFilterId
            ' returns that empty id for it.
            cmbAreaFilter.Items.Add(New UrlAreaFilterOption(String.Empty, "Alle"))
            For Each area In GetActiveAreas()
                cmbAreaFilter.Items.Add(New UrlAreaFilterOption(area.Id, area.Name))
            Next
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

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
    ''' Skips null and inactive areas, then sorts by SortOrder and then by name, ignoring case. For
    ''' example, "beta" with order 1 and "Zeta" and "alpha" with order 0 come out as alpha, Zeta,
    ''' beta. Every call returns a new list.
    ''' </summary>
    Private Function GetActiveAreas() As List(Of VaultAreaDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing Then
            Return New List(Of VaultAreaDefinition)()
        End If

        Return _currentVault.Areas.
            Where(Function(area) area IsNot Nothing AndAlso area.IsActive).
            OrderBy(Function(area) area.SortOrder).
            ThenBy(Function(area) area.Name, StringComparer.CurrentCultureIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Only active categories whose AreaId equals the given id, ignoring case, are returned. They
    ''' are sorted like areas, first by SortOrder and then by name.
    ''' </summary>
    Private Function GetActiveCategories(areaId As String) As List(Of VaultCategoryDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing Then
            Return New List(Of VaultCategoryDefinition)()
        End If

        Return _currentVault.Categories.
            Where(Function(category) category IsNot Nothing AndAlso category.IsActive AndAlso String.Equals(category.AreaId, areaId, StringComparison.OrdinalIgnoreCase)).
            OrderBy(Function(category) category.SortOrder).
            ThenBy(Function(category) category.Name, StringComparer.CurrentCultureIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Unlike GetActiveAreas, this also finds inactive areas; a blank id yields Nothing.
    ''' </summary>
    Private Function FindAreaById(areaId As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaId) Then
            Return Nothing
        End If

        Return _currentVault.Areas.FirstOrDefault(Function(area) String.Equals(area.Id, areaId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The trimmed name is compared ignoring case, so " arbeit " finds an area named "Arbeit",
    ''' including an inactive one.
    ''' </summary>
    Private Function FindAreaByName(areaName As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaName) Then
            Return Nothing
        End If

        Return _currentVault.Areas.FirstOrDefault(Function(area) String.Equals(area.Name, areaName.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindCategoryById(categoryId As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(categoryId) Then
            Return Nothing
        End If

        Return _currentVault.Categories.FirstOrDefault(Function(category) String.Equals(category.Id, categoryId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Matching is scoped to one area, so equal category names in different areas stay separate
    ''' definitions.
    ''' </summary>
    Private Function FindCategoryByName(areaId As String, categoryName As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(categoryName) Then
            Return Nothing
        End If

        Return _currentVault.Categories.FirstOrDefault(Function(category) String.Equals(category.AreaId, areaId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(category.Name, categoryName.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Tries, in order: the selected combo item, an existing area whose name matches the typed
    ''' text, a newly created area from that text, and the default editor area. Only when all four
    ''' give Nothing does it report a status message, focus the combo and return False.
    ''' </summary>
    Private Function TryResolveEditorArea(entry As NotesEntry, ByRef area As VaultAreaDefinition) As Boolean
        area = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        Dim enteredAreaName = GetComboBoxText(cmbScope)
        If area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(enteredAreaName) Then
            area = FindAreaByName(enteredAreaName)
        End If

        If area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(enteredAreaName) Then
            area = CreateAreaDefinition(enteredAreaName)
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
    ''' A selected category that belongs to another area is dropped, then the typed name is looked
    ''' up or created within the resolved area. The method always returns True, so leaving the
    ''' category blank is allowed.
    ''' </summary>
    Private Function TryResolveEditorCategory(entry As NotesEntry, area As VaultAreaDefinition, ByRef category As VaultCategoryDefinition) As Boolean
        category = TryCast(cmbCategory.SelectedItem, VaultCategoryDefinition)
        Dim enteredCategoryName = GetComboBoxText(cmbCategory)

        If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, area.Id, StringComparison.OrdinalIgnoreCase) Then
            category = Nothing
        End If

        If category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(enteredCategoryName) Then
            category = FindCategoryByName(area.Id, enteredCategoryName)
        End If

        If category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(enteredCategoryName) Then
            category = CreateCategoryDefinition(area.Id, enteredCategoryName)
        End If

        Return True
    End Function

    ''' <summary>
    ''' A name that already exists is reused instead of duplicated. SortOrder follows the highest
    ''' value across all areas, inactive ones included: with orders 0, 2 and 5 the new area gets 6,
    ''' and an empty list gives 0. _currentVault and its Areas list must not be Nothing here.
    ''' </summary>
    Private Function CreateAreaDefinition(areaName As String) As VaultAreaDefinition
        Dim normalizedName = If(areaName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return Nothing
        End If

        Dim existing = FindAreaByName(normalizedName)
        If existing IsNot Nothing Then
            Return existing
        End If

        Dim now = DateTime.UtcNow
        Dim area As New VaultAreaDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .Name = normalizedName,
            .IsActive = True,
            .SortOrder = If(_currentVault.Areas.Count = 0, 0, _currentVault.Areas.Max(Function(it) it.SortOrder) + 1),
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }

        _currentVault.Areas.Add(area)
        ' The filter selection is read before RefreshAreaFilterItems clears the filter items, so
        ' it can be restored afterwards.
        Dim selectedFilterId = GetSelectedAreaFilterId()
        RefreshAreaEditorItems()
        RefreshAreaFilterItems()
        SelectAreaFilter(selectedFilterId)
        ' Selecting the new area programmatically must not run cmbScope_SelectionChanged, which
        ' would empty the category combo while the entry is being written.
        _isLoadingStructureControls = True
        Try
            SetAreaComboValue(area.Id, area.Name)
        Finally
            _isLoadingStructureControls = False
        End Try

        Return area
    End Function

    ''' <summary>
    ''' Returns an existing category of the same area and name when there is one. SortOrder is one
    ''' past the highest value among that area's active categories only: orders 1 and 3 give 4, and
    ''' none gives 0.
    ''' </summary>
    Private Function CreateCategoryDefinition(areaId As String, categoryName As String) As VaultCategoryDefinition
        Dim normalizedName = If(categoryName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return Nothing
        End If

        Dim existingCategory = FindCategoryByName(areaId, normalizedName)
        If existingCategory IsNot Nothing Then
            Return existingCategory
        End If

        Dim activeCategories = GetActiveCategories(areaId)

        Dim now = DateTime.UtcNow
        Dim category As New VaultCategoryDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .AreaId = areaId,
            .Name = normalizedName,
            .IsActive = True,
            .SortOrder = If(activeCategories.Count = 0, 0, activeCategories.Max(Function(it) it.SortOrder) + 1),
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }

        _currentVault.Categories.Add(category)
        ' The category list is rebuilt for the target area so that the new definition can be
        ' selected in the combo.
        RefreshCategoryEditorItems(areaId)
        SetCategoryComboValue(category.Id, category.Name)
        Return category
    End Function

    ''' <summary>
    ''' A user-chosen area invalidates the current category, so the category list is reloaded for
    ''' that area and the category selection is cleared. Typed text with no selected item gives an
    ''' empty area id.
    ''' </summary>
    Private Sub cmbScope_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoadingStructureControls Then
            Return
        End If

        Dim area = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        Dim areaId = If(area Is Nothing, String.Empty, area.Id)
        RefreshCategoryEditorItems(areaId)
        cmbCategory.SelectedItem = Nothing
        cmbCategory.Text = String.Empty
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Reloads the categories each time the list opens, falling back to a name lookup so that a
    ''' typed but unselected area still shows its categories.
    ''' </summary>
    Private Sub cmbCategory_DropDownOpened(sender As Object, e As EventArgs)
        Dim area = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        If area Is Nothing Then
            area = FindAreaByName(GetComboBoxText(cmbScope))
        End If

        Dim areaId = If(area Is Nothing, String.Empty, area.Id)
        RefreshCategoryEditorItems(areaId)
    End Sub

    ''' <summary>
    ''' Editable combos report their typed text, others the selected item's ToString. Both are
    ''' trimmed, and a Nothing combo or value gives an empty string.
    ''' </summary>
    Private Shared Function GetComboBoxText(combo As ComboBox) As String
        If combo Is Nothing Then
            Return String.Empty
        End If

        If combo.IsEditable Then
            Return If(combo.Text, String.Empty).Trim()
        End If

        Return If(combo.SelectedItem?.ToString(), String.Empty).Trim()
    End Function

    ''' <summary>
    ''' When the id is found, the definition is selected and its current name is shown. Otherwise
    ''' only the given name is put into the text, so a name with no matching definition still
    ''' appears in the editor.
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

    Private Sub SetCategoryComboValue(categoryId As String, categoryName As String)
        Dim category = FindCategoryById(categoryId)
        If category IsNot Nothing Then
            cmbCategory.SelectedItem = category
            cmbCategory.Text = category.Name
            Return
        End If

        cmbCategory.SelectedItem = Nothing
        cmbCategory.Text = If(categoryName, String.Empty)
    End Sub

    ''' <summary>
    ''' Returns Nothing only when there is no active area at all; an inactive area chosen in the
    ''' filter is passed over in favour of the first active one.
    ''' </summary>
    Private Function GetDefaultEditorArea() As VaultAreaDefinition
        Dim selectedAreaId = GetSelectedAreaFilterId()
        Dim selectedArea = FindAreaById(selectedAreaId)
        If selectedArea IsNot Nothing AndAlso selectedArea.IsActive Then
            Return selectedArea
        End If

        Return GetActiveAreas().FirstOrDefault()
    End Function

    Private Function GetSelectedAreaFilterId() As String
        Dim filterOption = TryCast(cmbAreaFilter.SelectedItem, UrlAreaFilterOption)
        If filterOption IsNot Nothing Then
            Return filterOption.AreaId
        End If
        Return String.Empty
    End Function

End Class
