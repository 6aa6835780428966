' Manages the password vault's areas and categories from the entry editor's point of view. Ids are
' matched ordinally ignoring case, and names are matched ignoring case in the current culture
' after trimming the input. Callers resolve the editor's area first with TryResolveEditorArea and
' pass the result to TryResolveEditorCategory, because category names are only unique within an
' area. Renames write the new display name into every loaded entry in _entries. The combo handlers
' set _isLoadingStructureControls while refilling so nested selection events do not cascade. The
' structure button snapshots the lists, lets a modal window edit them, merges the result keeping
' removed definitions inactive, refreshes, and saves.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models

Partial Public Class PasswordManagerView
    Inherits UserControl


    ''' <summary>
    ''' Returns a new list, so callers may change it freely. Null, inactive and other-area
    ''' categories are dropped, then items are sorted by SortOrder and ties are broken by name.
    ''' Example: (0,"beta"), (1,"Aaa"), (0,"Alpha") come out as Alpha, beta, Aaa. Without a vault
    ''' the list is empty.
    ''' </summary>
    Private Function GetActiveCategories(areaId As String) As List(Of VaultCategoryDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing Then
            Return New List(Of VaultCategoryDefinition)()
        End If
        Return _currentVault.Categories _
            .Where(Function(category) category IsNot Nothing AndAlso category.IsActive AndAlso
                                      String.Equals(category.AreaId, areaId, StringComparison.OrdinalIgnoreCase)) _
            .OrderBy(Function(category) category.SortOrder) _
            .ThenBy(Function(category) category.Name, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Inactive areas are found too, and the first match wins. A blank id yields Nothing instead of
    ''' matching an area whose Id is empty.
    ''' </summary>
    Private Function FindAreaById(areaId As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaId) Then Return Nothing
        Return _currentVault.Areas.FirstOrDefault(Function(area) area IsNot Nothing AndAlso String.Equals(area.Id, areaId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Only the argument is trimmed, not the stored names. So " work " finds "Work", but a stored
    ''' "Work " would not be found. Inactive areas also match.
    ''' </summary>
    Private Function FindAreaByName(areaName As String) As VaultAreaDefinition
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing OrElse String.IsNullOrWhiteSpace(areaName) Then Return Nothing
        Dim normalizedName = areaName.Trim()
        Return _currentVault.Areas.FirstOrDefault(Function(area) area IsNot Nothing AndAlso String.Equals(area.Name, normalizedName, StringComparison.CurrentCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' Same rules as FindAreaById: the first match counts, inactive categories are included, and a
    ''' blank id gives Nothing.
    ''' </summary>
    Private Function FindCategoryById(categoryId As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(categoryId) Then Return Nothing
        Return _currentVault.Categories.FirstOrDefault(Function(category) category IsNot Nothing AndAlso String.Equals(category.Id, categoryId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Category names are scoped to one area. A "Mail" in another area is not returned, and both
    ''' arguments must be non-blank.
    ''' </summary>
    Private Function FindCategoryByName(areaId As String, categoryName As String) As VaultCategoryDefinition
        If _currentVault Is Nothing OrElse _currentVault.Categories Is Nothing OrElse String.IsNullOrWhiteSpace(areaId) OrElse String.IsNullOrWhiteSpace(categoryName) Then Return Nothing
        Dim normalizedName = categoryName.Trim()
        Return _currentVault.Categories.FirstOrDefault(Function(category) category IsNot Nothing AndAlso String.Equals(category.AreaId, areaId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(category.Name, normalizedName, StringComparison.CurrentCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' The id takes priority, and the name is only consulted when the id finds nothing, for example
    ''' when the id is blank or no longer exists.
    ''' </summary>
    Private Function ResolveAreaFromEditorText(areaId As String, areaName As String) As VaultAreaDefinition
        Dim resolvedArea As VaultAreaDefinition = FindAreaById(areaId)
        If resolvedArea IsNot Nothing Then Return resolvedArea
        Return FindAreaByName(areaName)
    End Function

    ''' <summary>
    ''' Returns False only when the user must act: the text is blank or the dialog is cancelled.
    ''' resolvedArea then stays Nothing. On True, resolvedArea is an existing, renamed or newly
    ''' created area. Only existing entries (isNewEntry False) can trigger a rename or the dialog.
    ''' New entries either match by name or get a new area.
    ''' </summary>
    Private Function TryResolveEditorArea(entry As PasswordManagerEntry, isNewEntry As Boolean, ByRef resolvedArea As VaultAreaDefinition) As Boolean
        resolvedArea = Nothing

        Dim typedAreaName As String = GetComboBoxText(cmbScope)
        If String.IsNullOrWhiteSpace(typedAreaName) Then
            SetStatus("Bitte einen Bereich auswählen oder neu eintragen.")
            cmbScope.Focus()
            Return False
        End If

        ' selectedExistingArea is the area the entry belongs to before this edit, not the combo's
        ' current selection.
        Dim selectedArea As VaultAreaDefinition = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        Dim areaByName As VaultAreaDefinition = FindAreaByName(typedAreaName)
        Dim selectedExistingArea As VaultAreaDefinition = If(isNewEntry, Nothing, FindAreaById(entry.AreaId))

        ' A name match always wins. If it is the entry's own area and the typed text differs only
        ' in ways the case-insensitive lookup ignores, the area is renamed to the typed spelling.
        ' Example: stored "Work", typed "work", so every entry in that area shows "work".
        If areaByName IsNot Nothing Then
            If selectedExistingArea IsNot Nothing AndAlso String.Equals(areaByName.Id, selectedExistingArea.Id, StringComparison.OrdinalIgnoreCase) Then
                If Not String.Equals(areaByName.Name, typedAreaName, StringComparison.Ordinal) Then
                    RenameAreaDefinition(selectedExistingArea, typedAreaName)
                    resolvedArea = selectedExistingArea
                    Return True
                End If
            End If
            resolvedArea = areaByName
            Return True
        End If

        ' Covers a combo selection whose name equals the typed text but was not found by the name
        ' lookup over the vault's list.
        If selectedArea IsNot Nothing AndAlso String.Equals(selectedArea.Name, typedAreaName, StringComparison.CurrentCultureIgnoreCase) Then
            resolvedArea = selectedArea
            Return True
        End If

        ' Reached when the typed name matches no area and the entry already has one. Yes renames
        ' that shared area for all its entries, No falls through to creating a new area for this
        ' entry only, and Cancel aborts without changes.
        If selectedExistingArea IsNot Nothing Then
            Dim affectedEntriesCount As Integer = CountEntriesForArea(selectedExistingArea.Id)
            Dim result = HeimdallDialogService.ShowQuestion(
                "Bereich ändern",
                $"Der Bereich ""{selectedExistingArea.Name}"" wird von {affectedEntriesCount} Einträgen verwendet." & Environment.NewLine &
                $"Ja: Bereich für alle Einträge in ""{typedAreaName}"" umbenennen." & Environment.NewLine &
                "Nein: neuen Bereich anlegen und nur diesen Eintrag zuordnen.",
                HeimdallDialogButtons.YesNoCancel, Nothing, False)

            If result = HeimdallDialogResult.Cancel Then
                Return False
            End If

            If result = HeimdallDialogResult.Yes Then
                RenameAreaDefinition(selectedExistingArea, typedAreaName)
                resolvedArea = selectedExistingArea
                Return True
            End If
        End If

        ' CreateAreaDefinition returns Nothing only without a loaded vault or with a blank name.
        ' The text was already checked for blanks, so False here means no vault.
        resolvedArea = CreateAreaDefinition(typedAreaName)
        Return resolvedArea IsNot Nothing
    End Function

    ''' <summary>
    ''' Mirrors TryResolveEditorArea for the category combo. area must not be Nothing because its Id
    ''' is read. A blank category text is allowed and returns True with Nothing, meaning the entry
    ''' has no category.
    ''' </summary>
    Private Function TryResolveEditorCategory(entry As PasswordManagerEntry, isNewEntry As Boolean, area As VaultAreaDefinition, ByRef resolvedCategory As VaultCategoryDefinition) As Boolean
        resolvedCategory = Nothing

        Dim typedCategoryName As String = GetComboBoxText(cmbCategory)
        If String.IsNullOrWhiteSpace(typedCategoryName) Then Return True

        Dim categoryByName As VaultCategoryDefinition = FindCategoryByName(area.Id, typedCategoryName)
        Dim selectedExistingCategory As VaultCategoryDefinition = If(isNewEntry, Nothing, FindCategoryById(entry.CategoryId))

        If categoryByName IsNot Nothing Then
            ' The entry's old category counts only if it belongs to the resolved area. When the
            ' entry moves to another area, its old category is never renamed.
            If selectedExistingCategory IsNot Nothing AndAlso String.Equals(selectedExistingCategory.AreaId, area.Id, StringComparison.OrdinalIgnoreCase) AndAlso
                               String.Equals(categoryByName.Id, selectedExistingCategory.Id, StringComparison.OrdinalIgnoreCase) Then
                If Not String.Equals(categoryByName.Name, typedCategoryName, StringComparison.Ordinal) Then
                    RenameCategoryDefinition(selectedExistingCategory, typedCategoryName)
                    resolvedCategory = selectedExistingCategory
                    Return True
                End If
            End If
            resolvedCategory = categoryByName
            Return True
        End If

        ' The rename question is asked only for a category in the same area. After an area change,
        ' the typed name gets a category created in the new area instead.
        If selectedExistingCategory IsNot Nothing AndAlso
           String.Equals(selectedExistingCategory.AreaId, area.Id, StringComparison.OrdinalIgnoreCase) Then
            Dim affectedEntriesCount As Integer = CountEntriesForCategory(selectedExistingCategory.Id)
            Dim result = HeimdallDialogService.ShowQuestion(
                "Kategorie ändern",
                $"Die Kategorie ""{selectedExistingCategory.Name}"" wird von {affectedEntriesCount} Einträgen verwendet." & Environment.NewLine &
                $"Ja: Kategorie für alle Einträge in ""{typedCategoryName}"" umbenennen." & Environment.NewLine &
                "Nein: neue Kategorie anlegen und nur diesen Eintrag zuordnen.",
                HeimdallDialogButtons.YesNoCancel, Nothing, False)

            If result = HeimdallDialogResult.Cancel Then
                Return False
            End If

            If result = HeimdallDialogResult.Yes Then
                RenameCategoryDefinition(selectedExistingCategory, typedCategoryName)
                resolvedCategory = selectedExistingCategory
                Return True
            End If
        End If

        ' Creates the category in the resolved area, or reuses one that matches by name. False
        ' only without a vault.
        resolvedCategory = CreateCategoryDefinition(area.Id, typedCategoryName)
        Return resolvedCategory IsNot Nothing
    End Function

    ''' <summary>
    ''' Idempotent by name: an existing area with that name, even an inactive one, is returned
    ''' instead of a duplicate. The new area sorts last, with max SortOrder + 1. Example: orders 0,
    ''' 3 and 1 give 4, and an empty list gives 0.
    ''' </summary>
    Private Function CreateAreaDefinition(areaName As String) As VaultAreaDefinition
        If _currentVault Is Nothing Then Return Nothing

        Dim normalizedName As String = (If(areaName, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Return Nothing

        Dim existingArea As VaultAreaDefinition = FindAreaByName(normalizedName)
        If existingArea IsNot Nothing Then Return existingArea

        Dim nextSortOrder As Integer = 0
        If _currentVault.Areas IsNot Nothing AndAlso _currentVault.Areas.Count > 0 Then
            nextSortOrder = _currentVault.Areas.Max(Function(areaDefinition) areaDefinition.SortOrder) + 1
        End If

        Dim now As DateTime = DateTime.UtcNow
        ' The id is a fresh GUID in "D" format (hyphenated, no braces). CreatedAtUtc and
        ' UpdatedAtUtc share one timestamp so they are equal on creation.
        Dim newArea As New VaultAreaDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .Name = normalizedName,
            .IsActive = True,
            .SortOrder = nextSortOrder,
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }
        ' The area is appended to the vault's live list. Any UI bound to that list or rebuilt from
        ' it sees the area on its next refresh.
        _currentVault.Areas.Add(newArea)
        Return newArea
    End Function

    ''' <summary>
    ''' Works like CreateAreaDefinition, but reuse is checked within the area and SortOrder is
    ''' computed per area. Inactive categories count for the maximum. Example: area A holds 2 and 5
    ''' and area B holds 9, so a new category in A gets 6.
    ''' </summary>
    Private Function CreateCategoryDefinition(areaId As String, categoryName As String) As VaultCategoryDefinition
        If _currentVault Is Nothing Then Return Nothing

        Dim normalizedName As String = (If(categoryName, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(areaId) OrElse String.IsNullOrWhiteSpace(normalizedName) Then Return Nothing

        Dim existingCategory As VaultCategoryDefinition = FindCategoryByName(areaId, normalizedName)
        If existingCategory IsNot Nothing Then Return existingCategory

        Dim nextSortOrder As Integer = 0
        Dim existingCategories As List(Of VaultCategoryDefinition) = _currentVault.Categories.Where(Function(category) category IsNot Nothing AndAlso String.Equals(category.AreaId, areaId, StringComparison.OrdinalIgnoreCase)).ToList()
        If existingCategories.Count > 0 Then
            nextSortOrder = existingCategories.Max(Function(categoryDefinition) categoryDefinition.SortOrder) + 1
        End If

        Dim now As DateTime = DateTime.UtcNow
        Dim newCategory As New VaultCategoryDefinition() With {
            .Id = Guid.NewGuid().ToString("D"),
            .AreaId = areaId,
            .Name = normalizedName,
            .IsActive = True,
            .SortOrder = nextSortOrder,
            .CreatedAtUtc = now,
            .UpdatedAtUtc = now
        }
        _currentVault.Categories.Add(newCategory)
        Return newCategory
    End Function

    ''' <summary>
    ''' Blank names are ignored. Besides the definition, each loaded entry with this AreaId gets its
    ''' Scope text updated and IsAreaMissing cleared, so lists show the new name without a reload.
    ''' Whether the name clashes with another area is not checked here.
    ''' </summary>
    Private Sub RenameAreaDefinition(area As VaultAreaDefinition, newName As String)
        If area Is Nothing Then Return
        Dim normalizedName As String = (If(newName, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Return

        area.Name = normalizedName
        area.UpdatedAtUtc = DateTime.UtcNow

        For Each entry In _entries
            If entry Is Nothing OrElse Not String.Equals(entry.AreaId, area.Id, StringComparison.OrdinalIgnoreCase) Then Continue For
            entry.Scope = normalizedName
            entry.IsAreaMissing = False
        Next
    End Sub

    ''' <summary>
    ''' Category counterpart of RenameAreaDefinition. Entries are matched by CategoryId regardless
    ''' of their area, and their Category text and IsCategoryMissing flag are updated.
    ''' </summary>
    Private Sub RenameCategoryDefinition(category As VaultCategoryDefinition, newName As String)
        If category Is Nothing Then Return
        Dim normalizedName As String = (If(newName, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Return

        category.Name = normalizedName
        category.UpdatedAtUtc = DateTime.UtcNow

        For Each entry In _entries
            If entry Is Nothing OrElse Not String.Equals(entry.CategoryId, category.Id, StringComparison.OrdinalIgnoreCase) Then Continue For
            entry.Category = normalizedName
            entry.IsCategoryMissing = False
        Next
    End Sub

    ''' <summary>
    ''' Counts every non-null entry in _entries with this area id, including the entry being edited.
    ''' The count appears in the rename question.
    ''' </summary>
    Private Function CountEntriesForArea(areaId As String) As Integer
        Dim affectedEntriesCount As Integer = 0
        For Each item In _entries
            If item Is Nothing OrElse Not String.Equals(item.AreaId, areaId, StringComparison.OrdinalIgnoreCase) Then Continue For
            affectedEntriesCount += 1
        Next
        Return affectedEntriesCount
    End Function

    ''' <summary>
    ''' Same counting as CountEntriesForArea, keyed on CategoryId.
    ''' </summary>
    Private Function CountEntriesForCategory(categoryId As String) As Integer
        Dim affectedEntriesCount As Integer = 0
        For Each item In _entries
            If item Is Nothing OrElse Not String.Equals(item.CategoryId, categoryId, StringComparison.OrdinalIgnoreCase) Then Continue For
            affectedEntriesCount += 1
        Next
        Return affectedEntriesCount
    End Function

    Private Sub cmbScope_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Solange ein Datensatz geladen oder die Struktur-Combos befüllt werden,
        ' keine Kaskade auslösen.
        If _isLoadingEditor OrElse _isLoadingStructureControls Then Return

        ' Bereichsauswahl → Kategorie-Items für den Bereich neu aufbauen
        ' und den bisherigen Kategorie-Text wieder einsetzen.
        Dim previousCategoryText As String = GetComboBoxText(cmbCategory)

        ' Neuer Bereich: SelectedItem bevorzugen, sonst Name→Lookup.
        Dim area As VaultAreaDefinition = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        ' Typed text that names an existing area still refreshes the categories even when no item
        ' is selected.
        If area Is Nothing Then area = FindAreaByName(GetComboBoxText(cmbScope))

        ' Refilling items and setting the combo value raise selection events. The flag makes those
        ' handlers return early, and Finally clears it even if the refresh throws.
        _isLoadingStructureControls = True
        Try
            ' An unknown or new area passes an empty id.
            RefreshCategoryEditorItems(If(area Is Nothing, String.Empty, area.Id))
            ' The empty id forces a name lookup in the newly chosen area. If the old category text
            ' exists there it is selected, otherwise the text stays as free input for a later
            ' create.
            SetCategoryComboValue(String.Empty, previousCategoryText)
        Finally
            _isLoadingStructureControls = False
        End Try

        ' Editor als geändert markieren, auch wenn sich Auswahl/Items nicht ändern.
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Rebuilds the category items each time the list opens, so categories created since the last
    ''' fill are offered for the area currently chosen.
    ''' </summary>
    Private Sub cmbCategory_DropDownOpened(sender As Object, e As EventArgs)
        If _isLoadingEditor OrElse _isLoadingStructureControls Then Return

        Dim previousCategory As VaultCategoryDefinition = TryCast(cmbCategory.SelectedItem, VaultCategoryDefinition)
        Dim previousCategoryId As String = If(previousCategory Is Nothing, String.Empty, previousCategory.Id)
        Dim previousCategoryText As String = GetComboBoxText(cmbCategory)
        Dim area As VaultAreaDefinition = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
        If area Is Nothing Then area = FindAreaByName(GetComboBoxText(cmbScope))

        _isLoadingStructureControls = True
        Try
            RefreshCategoryEditorItems(If(area Is Nothing, String.Empty, area.Id))
            ' Unlike the area change, the previous id is passed, so the selected category survives
            ' the rebuild even though the items are new.
            SetCategoryComboValue(previousCategoryId, previousCategoryText)
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both combos. Trimmed typed text takes precedence, and the selected item's name is
    ''' the fallback when the text is empty. A combo without a matching selection gives an empty
    ''' string, never Nothing.
    ''' </summary>
    Private Shared Function GetComboBoxText(combo As ComboBox) As String
        If combo Is Nothing Then Return String.Empty

        Dim typedText = (If(combo.Text, String.Empty)).Trim()
        If Not String.IsNullOrWhiteSpace(typedText) Then Return typedText

        Dim selectedArea As VaultAreaDefinition = TryCast(combo.SelectedItem, VaultAreaDefinition)
        If selectedArea IsNot Nothing Then Return (If(selectedArea.Name, String.Empty)).Trim()

        Dim selectedCategory As VaultCategoryDefinition = TryCast(combo.SelectedItem, VaultCategoryDefinition)
        If selectedCategory IsNot Nothing Then Return (If(selectedCategory.Name, String.Empty)).Trim()

        Return String.Empty
    End Function

    ''' <summary>
    ''' The lookup goes by id first, then by name. When neither matches, SelectedItem is cleared and
    ''' the raw name is kept as text, so an area unknown to the vault remains visible and editable.
    ''' </summary>
    Private Sub SetAreaComboValue(areaId As String, areaName As String)
        If cmbScope Is Nothing Then Return
        Dim selectedArea As VaultAreaDefinition = FindAreaById(areaId)
        If selectedArea Is Nothing Then selectedArea = FindAreaByName(areaName)
        ' SelectedItem is assigned before Text so the explicit Text assignment is the final value
        ' shown.
        cmbScope.SelectedItem = selectedArea
        cmbScope.Text = If(selectedArea Is Nothing, If(areaName, String.Empty), selectedArea.Name)
    End Sub

    ''' <summary>
    ''' The id lookup is not limited to an area, but the name fallback is limited to the area shown
    ''' in cmbScope. The area combo should therefore be set before this is called.
    ''' </summary>
    Private Sub SetCategoryComboValue(categoryId As String, categoryName As String)
        If cmbCategory Is Nothing Then Return
        Dim selectedCategory As VaultCategoryDefinition = FindCategoryById(categoryId)
        ' Ohne Treffer über die Id die Kategorie nach Name im aktiven Bereich suchen.
        If selectedCategory Is Nothing Then
            Dim activeArea As VaultAreaDefinition = TryCast(cmbScope.SelectedItem, VaultAreaDefinition)
            If activeArea Is Nothing Then activeArea = FindAreaByName(GetComboBoxText(cmbScope))
            If activeArea IsNot Nothing Then
                selectedCategory = FindCategoryByName(activeArea.Id, categoryName)
            End If
        End If
        cmbCategory.SelectedItem = selectedCategory
        ' Without a match the given name stays in the text box, and an empty string replaces
        ' Nothing.
        cmbCategory.Text = If(selectedCategory Is Nothing, If(categoryName, String.Empty), selectedCategory.Name)
    End Sub

    ''' <summary>
    ''' The area chosen in the list filter is preferred when it exists and is active. Otherwise the
    ''' first entry of GetActiveAreas() is used, and Nothing is returned when there is none.
    ''' </summary>
    Private Function GetDefaultEditorArea() As VaultAreaDefinition
        Dim activeFilterAreaId As String = GetSelectedAreaFilterId()
        Dim activeFilterArea As VaultAreaDefinition = FindAreaById(activeFilterAreaId)
        If activeFilterArea IsNot Nothing AndAlso activeFilterArea.IsActive Then
            Return activeFilterArea
        End If

        Return GetActiveAreas().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Gives an empty string without the filter combo or when the selection is not a
    ''' UrlAreaFilterOption.
    ''' </summary>
    Private Function GetSelectedAreaFilterId() As String
        If cmbAreaFilter Is Nothing Then Return String.Empty
        Dim selectedOption As UrlAreaFilterOption = TryCast(cmbAreaFilter.SelectedItem, UrlAreaFilterOption)
        Return If(selectedOption Is Nothing, String.Empty, selectedOption.AreaId)
    End Function

    ''' <summary>
    ''' Selects the first option whose AreaId equals the trimmed id, ignoring case. An unknown or
    ''' blank id falls back to the first item, or to Nothing if that item is not a
    ''' UrlAreaFilterOption.
    ''' </summary>
    Private Sub SelectAreaFilter(areaId As String)
        If cmbAreaFilter Is Nothing Then Return
        Dim normalizedAreaId As String = (If(areaId, String.Empty)).Trim()
        Dim selectedOption As UrlAreaFilterOption = Nothing
        For Each item In cmbAreaFilter.Items
            Dim filterOption As UrlAreaFilterOption = TryCast(item, UrlAreaFilterOption)
            If filterOption Is Nothing OrElse Not String.Equals(filterOption.AreaId, normalizedAreaId, StringComparison.OrdinalIgnoreCase) Then Continue For
            selectedOption = filterOption
            Exit For
        Next

        If selectedOption Is Nothing AndAlso cmbAreaFilter.Items.Count > 0 Then
            selectedOption = TryCast(cmbAreaFilter.Items(0), UrlAreaFilterOption)
        End If

        cmbAreaFilter.SelectedItem = selectedOption
    End Sub

    Private Sub btnManageStructure_Click(sender As Object, e As RoutedEventArgs)
        ' Unsaved editor changes are settled first, so the later refresh of the editor controls
        ' does not discard them. A False result means the user did not continue.
        If Not TryResolvePendingEditorChanges("Bereiche oder Kategorien verwalten") Then Return
        If _currentVault Is Nothing Then
            HeimdallDialogService.ShowWarning("Tresor nicht geladen", "Bereiche und Kategorien können erst verwaltet werden, wenn die Passwortdatei vollständig geladen wurde.", Nothing)
            Return
        End If
        ' Clones are taken before the window receives the live lists, so the merge compares
        ' against the structure as it was when the window opened.
        Dim previousAreas = _currentVault.Areas.Select(Function(areaDefinition) CloneArea(areaDefinition)).ToList()
        Dim previousCategories = _currentVault.Categories.Select(Function(categoryDefinition) CloneCategory(categoryDefinition)).ToList()
        ' The window works on the live lists, which is why the snapshots above are needed. The
        ' usage counts show how many entries each definition affects.
        Dim structureWindow As New VaultStructureManagerWindow(_currentVault.Areas, _currentVault.Categories, BuildAreaUsageCounts(), BuildCategoryUsageCounts())
        Dim mainWindow = Window.GetWindow(Me)
        ' Setting the owner keeps the modal window in front of the main window.
        If mainWindow IsNot Nothing Then structureWindow.Owner = mainWindow
        Dim dialogResult As Boolean? = structureWindow.ShowDialog()
        ' A result of False or Nothing leaves the vault untouched.
        If Not dialogResult.GetValueOrDefault(False) Then Return

        ' From here on the vault holds the window's result lists, with removed definitions kept
        ' as inactive (as the notes and URL views do), so a sync does not bring them back. Every
        ' later step reads these lists, so they must be assigned first.
        Dim structureChangedAtUtc As DateTime = DateTime.UtcNow
        _currentVault.Areas = NotesView.MergeStructureAreasWithInactiveDefinitions(previousAreas, structureWindow.ResultAreas, structureChangedAtUtc)
        _currentVault.Categories = NotesView.MergeStructureCategoriesWithInactiveDefinitions(previousCategories, structureWindow.ResultCategories, structureChangedAtUtc)
        ' Categories of areas that are now inactive are deactivated with the same timestamp.
        NotesView.DeactivateCategoriesOfInactiveAreas(_currentVault.Areas, _currentVault.Categories, structureChangedAtUtc)
        If _currentVault.Settings Is Nothing Then _currentVault.Settings = New PasswordVaultSettingsPayload()
        Dim preferredFilterId As String = (If(_currentVault.Settings.PreferredAreaFilterId, String.Empty)).Trim()
        Dim preferredFilterArea As VaultAreaDefinition = FindAreaById(preferredFilterId)
        ' A remembered filter that points to a missing or inactive area is cleared, both in the
        ' settings and in the persisted copy.
        If Not String.IsNullOrWhiteSpace(preferredFilterId) AndAlso (preferredFilterArea Is Nothing OrElse Not preferredFilterArea.IsActive) Then
            _currentVault.Settings.PreferredAreaFilterId = String.Empty
            _persistedAreaFilterId = String.Empty
        End If

        ' Entry definitions are refreshed first, so the controls, list and status that follow read
        ' the updated names and flags.
        RefreshEntryDefinitionsAfterStructureChange()
        RefreshStructureControlsPreservingEditor()
        RefreshEntryView()
        UpdateListStatus()

        Dim errorMessage As String = Nothing
        ' When the save fails, the persisted vault is restored and a message is shown, so memory
        ' and file stay consistent.
        If Not SaveVaultFile(errorMessage) Then
            RestorePersistedVaultAfterFailure("Bereiche und Kategorien konnten nicht gespeichert werden: " & errorMessage)
            Return
        End If
        ' The persisted filter id is updated only after a successful save.
        _persistedAreaFilterId = (If(_currentVault.Settings.PreferredAreaFilterId, String.Empty)).Trim()
        SetStatus("Bereiche und Kategorien wurden gespeichert.")
    End Sub

End Class
