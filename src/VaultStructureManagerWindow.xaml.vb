' A WPF dialog that lets the user edit a two-level structure of areas and their categories in
' memory, then hands the edited lists back to the caller. The constructor copies the incoming
' definitions into manager items, orders them by SortOrder then name, and attaches a usage count
' to each by Id. Categories are shown through a filtered view that lists only those whose AreaId
' matches the area selected on the left. Selection handlers load the chosen item into the editor
' fields, while save and delete buttons change the collections in place. Results are published
' only when Apply builds ResultAreas and ResultCategories, and the _isLoadingEditor flag mutes the
' selection handlers while code itself changes selection or editor fields.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models

Partial Public Class VaultStructureManagerWindow

    ''' <summary>
    ''' All areas, bound directly as the area list's ItemsSource, so adds and removes show at once.
    ''' </summary>
    Private ReadOnly _areas As ObservableCollection(Of VaultAreaManagerItem)
    ''' <summary>
    ''' Categories of every area in one collection; the category list sees them only through
    ''' _categoryView.
    ''' </summary>
    Private ReadOnly _categories As ObservableCollection(Of VaultCategoryManagerItem)
    ''' <summary>
    ''' The default view over _categories. Its filter reads the current area selection each time it
    ''' runs, so it must be refreshed after the selected area changes or the categories change.
    ''' </summary>
    Private ReadOnly _categoryView As ICollectionView
    ''' <summary>
    ''' While True, both SelectionChanged handlers return at once, so selection or text changes made
    ''' by code do not reload the editors or refilter.
    ''' </summary>
    Private _isLoadingEditor As Boolean

    ''' <summary>
    ''' Stay Nothing unless Apply is pressed; a caller must check DialogResult before reading them.
    ''' </summary>
    Public Property ResultAreas As List(Of VaultAreaDefinition)
    Public Property ResultCategories As List(Of VaultCategoryDefinition)

    ''' <summary>
    ''' Takes the stored definitions plus usage counts keyed by Id. Either usage dictionary may be
    ''' Nothing, in which case every count is 0.
    ''' </summary>
    Public Sub New(areas As IEnumerable(Of VaultAreaDefinition),
                   categories As IEnumerable(Of VaultCategoryDefinition),
                   areaUsage As IDictionary(Of String, Integer),
                   categoryUsage As IDictionary(Of String, Integer))
        InitializeComponent()
        ' Tooltips are built right after InitializeComponent, because the controls and style
        ' resources they use must exist first.
        ConfigureToolTips()
        _areas = New ObservableCollection(Of VaultAreaManagerItem)()
        _categories = New ObservableCollection(Of VaultCategoryManagerItem)()

        ' The collections are filled before binding, so the lists show the sorted items on first
        ' display.
        LoadAreas(areas, areaUsage)
        LoadCategories(categories, categoryUsage)

        lstAreas.ItemsSource = _areas
        ' The filter is attached before the view is bound, so unrelated categories never appear.
        _categoryView = CollectionViewSource.GetDefaultView(_categories)
        _categoryView.Filter = AddressOf FilterCategoryForSelectedArea
        lstCategories.ItemsSource = _categoryView

        ' Selecting the first area relies on the selection change to load the editor and refilter
        ' categories. With no areas nothing changes selection, so the editor is cleared and the
        ' category controls disabled directly.
        If _areas.Count > 0 Then
            lstAreas.SelectedIndex = 0
        Else
            ClearAreaEditor()
            RefreshCategoryAreaState()
        End If
    End Sub

    ''' <summary>
    ''' Copies definitions into manager items in display order. A Nothing list leaves _areas empty,
    ''' Nothing entries are skipped, and Nothing Id or Name become empty strings.
    ''' </summary>
    Private Sub LoadAreas(areas As IEnumerable(Of VaultAreaDefinition),
                          areaUsage As IDictionary(Of String, Integer))
        If areas Is Nothing Then Return

        Dim orderedAreas As New List(Of VaultAreaDefinition)()
        For Each area In areas
            If area IsNot Nothing Then orderedAreas.Add(area)
        Next
        ' Sorted before adding so that the bound list starts out ordered by SortOrder, then name.
        orderedAreas.Sort(AddressOf CompareAreaDefinitions)

        For Each area In orderedAreas
            Dim usageCount = GetUsageCount(areaUsage, area.Id)
            _areas.Add(New VaultAreaManagerItem() With {
                .Id = If(area.Id, String.Empty),
                .Name = If(area.Name, String.Empty),
                .IsActive = area.IsActive,
                .SortOrder = area.SortOrder,
                .CreatedAtUtc = area.CreatedAtUtc,
                .UpdatedAtUtc = area.UpdatedAtUtc,
                .UsageCount = usageCount
            })
        Next
    End Sub

    ''' <summary>
    ''' Same copy as LoadAreas. A Nothing AreaId becomes empty, so such a category is shown only
    ''' under an area whose Id is also empty.
    ''' </summary>
    Private Sub LoadCategories(categories As IEnumerable(Of VaultCategoryDefinition),
                               categoryUsage As IDictionary(Of String, Integer))
        If categories Is Nothing Then Return

        Dim orderedCategories As New List(Of VaultCategoryDefinition)()
        For Each category In categories
            If category IsNot Nothing Then orderedCategories.Add(category)
        Next
        ' Sorts across all areas at once; the filtered view keeps this relative order inside each
        ' area.
        orderedCategories.Sort(AddressOf CompareCategoryDefinitions)

        For Each category In orderedCategories
            Dim usageCount = GetUsageCount(categoryUsage, category.Id)
            _categories.Add(New VaultCategoryManagerItem() With {
                .Id = If(category.Id, String.Empty),
                .AreaId = If(category.AreaId, String.Empty),
                .Name = If(category.Name, String.Empty),
                .IsActive = category.IsActive,
                .SortOrder = category.SortOrder,
                .CreatedAtUtc = category.CreatedAtUtc,
                .UpdatedAtUtc = category.UpdatedAtUtc,
                .UsageCount = usageCount
            })
        Next
    End Sub

    ''' <summary>
    ''' Nothing sorts after any item. Otherwise SortOrder ascends, and ties fall back to a
    ''' culture-aware, case-insensitive name comparison. For example, SortOrder 0 "Zeta" comes
    ''' before SortOrder 1 "Alpha", and SortOrder 1 "alpha" comes before SortOrder 1 "Beta".
    ''' </summary>
    Private Shared Function CompareAreaDefinitions(leftItem As VaultAreaDefinition,
                                                   rightItem As VaultAreaDefinition) As Integer
        If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
        If leftItem Is Nothing Then Return 1
        If rightItem Is Nothing Then Return -1

        Dim result = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
        If result <> 0 Then Return result

        Return StringComparer.CurrentCultureIgnoreCase.Compare(If(leftItem.Name, String.Empty), If(rightItem.Name, String.Empty))
    End Function

    ''' <summary>
    ''' Same ordering rule as CompareAreaDefinitions, applied to category definitions regardless of
    ''' their area.
    ''' </summary>
    Private Shared Function CompareCategoryDefinitions(leftItem As VaultCategoryDefinition,
                                                       rightItem As VaultCategoryDefinition) As Integer
        If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
        If leftItem Is Nothing Then Return 1
        If rightItem Is Nothing Then Return -1

        Dim result = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
        If result <> 0 Then Return result

        Return StringComparer.CurrentCultureIgnoreCase.Compare(If(leftItem.Name, String.Empty), If(rightItem.Name, String.Empty))
    End Function

    ''' <summary>
    ''' Returns 0 when there is no lookup or the Id has no entry, because TryGetValue leaves the
    ''' default value on a miss. A Nothing Id is looked up as the empty string. Key matching follows
    ''' whatever comparer the caller's dictionary uses.
    ''' </summary>
    Private Shared Function GetUsageCount(usageLookup As IDictionary(Of String, Integer),
                                          itemId As String) As Integer
        If usageLookup Is Nothing Then Return 0

        Dim usageCount = 0
        usageLookup.TryGetValue(If(itemId, String.Empty), usageCount)
        Return usageCount
    End Function

    ''' <summary>
    ''' DragMove throws when the left button is no longer down by the time it runs, so that
    ''' exception is swallowed and a quick click on the title bar does nothing.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            Try
                DragMove()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closes with DialogResult False; the results stay Nothing, and in-window edits are dropped.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Builds both result lists before setting DialogResult, because setting it closes the window
    ''' and the caller then reads the results.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs)
        ResultAreas = BuildAreaResult()
        ResultCategories = BuildCategoryResult()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Sorts a copy so the bound collection and the visible order are not changed. SortOrder values
    ''' are never renumbered, so gaps left by deletions pass through as they are.
    ''' </summary>
    Private Function BuildAreaResult() As List(Of VaultAreaDefinition)
        Dim orderedItems As New List(Of VaultAreaManagerItem)(_areas)
        orderedItems.Sort(AddressOf CompareAreaManagerItems)

        Dim areaDefinitions As New List(Of VaultAreaDefinition)()
        For Each item In orderedItems
            areaDefinitions.Add(item.ToDefinition())
        Next

        Return areaDefinitions
    End Function

    ''' <summary>
    ''' Returns one flat list for all areas. Category SortOrder counts per area, so areas
    ''' interleave: area A with orders 0 and 1 and area B with order 0 come out as 0, 0, 1.
    ''' </summary>
    Private Function BuildCategoryResult() As List(Of VaultCategoryDefinition)
        Dim orderedCategories As New List(Of VaultCategoryManagerItem)(_categories)
        orderedCategories.Sort(AddressOf CompareCategoryManagerItems)

        Dim categoryDefinitions As New List(Of VaultCategoryDefinition)()
        For Each item In orderedCategories
            categoryDefinitions.Add(item.ToDefinition())
        Next

        Return categoryDefinitions
    End Function

    ''' <summary>
    ''' Same ordering rule as CompareAreaDefinitions, for the edited manager items.
    ''' </summary>
    Private Shared Function CompareAreaManagerItems(leftItem As VaultAreaManagerItem,
                                                    rightItem As VaultAreaManagerItem) As Integer
        If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
        If leftItem Is Nothing Then Return 1
        If rightItem Is Nothing Then Return -1

        Dim result = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
        If result <> 0 Then Return result

        Return StringComparer.CurrentCultureIgnoreCase.Compare(If(leftItem.Name, String.Empty), If(rightItem.Name, String.Empty))
    End Function

    ''' <summary>
    ''' Same ordering rule again, for category manager items.
    ''' </summary>
    Private Shared Function CompareCategoryManagerItems(leftItem As VaultCategoryManagerItem,
                                                        rightItem As VaultCategoryManagerItem) As Integer
        If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
        If leftItem Is Nothing Then Return 1
        If rightItem Is Nothing Then Return -1

        Dim result = leftItem.SortOrder.CompareTo(rightItem.SortOrder)
        If result <> 0 Then Return result

        Return StringComparer.CurrentCultureIgnoreCase.Compare(If(leftItem.Name, String.Empty), If(rightItem.Name, String.Empty))
    End Function

    ''' <summary>
    ''' Skipped while code is driving selection. Otherwise the editor is loaded with the new area,
    ''' or cleared for no selection, and the category view is refiltered for it.
    ''' </summary>
    Private Sub lstAreas_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoadingEditor Then Return

        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        LoadAreaEditor(selectedArea)
        RefreshCategoryAreaState()
    End Sub

    ''' <summary>
    ''' Clears the selection under the flag so the handler does not also run. With no area selected,
    ''' the next save creates a new area instead of renaming one.
    ''' </summary>
    Private Sub btnNewArea_Click(sender As Object, e As RoutedEventArgs)
        _isLoadingEditor = True
        Try
            lstAreas.SelectedItem = Nothing
            ClearAreaEditor()
        Finally
            _isLoadingEditor = False
        End Try

        ' Refreshed by hand because the muted handler did not run; with no area selected, this
        ' disables the category fields.
        RefreshCategoryAreaState()
        txtAreaName.Focus()
        SetStatus("Neuen Bereich eingeben und mit Übernehmen anlegen.")
    End Sub

    ''' <summary>
    ''' The name is trimmed before both the empty check and the duplicate check, so "  Work " is
    ''' stored and compared as "Work".
    ''' </summary>
    Private Sub btnSaveArea_Click(sender As Object, e As RoutedEventArgs)
        Dim areaName = If(txtAreaName.Text, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(areaName) Then
            HeimdallDialogService.ShowWarning("Bereichsname fehlt", "Bitte gib einen Namen für den Bereich ein.", Nothing)
            txtAreaName.Focus()
            Return
        End If

        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        ' The edited area is excluded from the search, so renaming an area to its own name or
        ' changing only its case is allowed.
        Dim duplicateArea = FindAreaByName(areaName, selectedArea)
        If duplicateArea IsNot Nothing Then
            HeimdallDialogService.ShowWarning("Bereich bereits vorhanden",
                                              "Ein Bereich mit dem Namen '" & duplicateArea.Name & "' ist bereits vorhanden.",
                                              Nothing)
            Return
        End If

        ' No selection means create. The area gets a fresh GUID Id and a SortOrder one past the
        ' current maximum. The checkbox state is read with a fallback to active when it is
        ' indeterminate.
        If selectedArea Is Nothing Then
            selectedArea = New VaultAreaManagerItem() With {
                .Id = Guid.NewGuid().ToString("D"),
                .Name = areaName,
                .IsActive = chkAreaActive.IsChecked.GetValueOrDefault(True),
                .SortOrder = GetNextAreaSortOrder(),
                .CreatedAtUtc = DateTime.UtcNow,
                .UpdatedAtUtc = DateTime.UtcNow,
                .UsageCount = 0
            }
            _areas.Add(selectedArea)
            ' Selecting the new item fires the area selection handler, which reloads the editor
            ' and refilters categories for the new area.
            lstAreas.SelectedItem = selectedArea
            SetStatus("Bereich wurde angelegt.")
        Else
            selectedArea.Name = areaName
            selectedArea.IsActive = chkAreaActive.IsChecked.GetValueOrDefault(True)
            selectedArea.UpdatedAtUtc = DateTime.UtcNow
            ' Re-renders the list items so the changed name and active state become visible.
            lstAreas.Items.Refresh()
            SetStatus("Bereich wurde aktualisiert. Zugeordnete Einträge bleiben dem Bereich zugeordnet.")
        End If

        ' Runs after both branches so the category hint shows the current area name. It also
        ' resets the category selection to the first category.
        RefreshCategoryAreaState()
    End Sub

    ''' <summary>
    ''' Reference-compares against the excluded item and matches names with the current culture,
    ''' ignoring case. Returns the first match, or Nothing.
    ''' </summary>
    Private Function FindAreaByName(areaName As String,
                                    excludedArea As VaultAreaManagerItem) As VaultAreaManagerItem
        For Each areaItem In _areas
            If areaItem Is excludedArea Then Continue For
            If String.Equals(areaItem.Name, areaName, StringComparison.CurrentCultureIgnoreCase) Then Return areaItem
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Requires a selected area. It tallies the area's own usage and the usage of its categories so
    ''' that the confirmation can show what becomes unassigned.
    ''' </summary>
    Private Sub btnDeleteArea_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        If selectedArea Is Nothing Then
            HeimdallDialogService.ShowWarning("Kein Bereich ausgewählt",
                                              "Bitte wähle zuerst den Bereich aus, der gelöscht werden soll.",
                                              Nothing)
            Return
        End If

        Dim affectedCategories As New List(Of VaultCategoryManagerItem)()
        Dim affectedCategoryEntries As Integer = 0
        For Each categoryItem In _categories
            ' The AreaId match is ordinal and case-insensitive, the same rule the filter uses, so
            ' this finds exactly the categories shown under this area.
            If String.Equals(categoryItem.AreaId, selectedArea.Id, StringComparison.OrdinalIgnoreCase) Then
                affectedCategories.Add(categoryItem)
                affectedCategoryEntries += categoryItem.UsageCount
            End If
        Next

        ' For example, an area used 3 times with two categories used 4 and 1 times reports 3
        ' direct entries, 2 categories and 5 category entries.
        Dim details = "Direkt zugeordnete Einträge: " & selectedArea.UsageCount.ToString() & Environment.NewLine &
                      "Zugehörige Kategorien: " & affectedCategories.Count.ToString() & Environment.NewLine &
                      "Einträge in diesen Kategorien: " & affectedCategoryEntries.ToString()

        If HeimdallDialogService.ShowQuestion("Bereich endgültig löschen",
                                              "Der Bereich '" & selectedArea.Name & "' und seine Kategorien werden aus der Auswahlliste entfernt. Einträge bleiben vollständig erhalten und werden anschließend als nicht zugeordnet markiert.",
                                              HeimdallDialogButtons.YesNo,
                                              details,
                                              True) = HeimdallDialogResult.Yes Then
            ' Categories are removed first, so the refiltering triggered when the area leaves the
            ' selection does not find orphans.
            For Each categoryItem In affectedCategories
                _categories.Remove(categoryItem)
            Next

            ' The index is captured before removal and clamped afterwards. Deleting index 2 of 3
            ' leaves 2 items and selects index 1, while deleting index 0 selects the item that
            ' moved into index 0.
            Dim selectedIndex = lstAreas.SelectedIndex
            _areas.Remove(selectedArea)

            If _areas.Count > 0 Then
                lstAreas.SelectedIndex = Math.Min(Math.Max(selectedIndex, 0), _areas.Count - 1)
            Else
                ' With the last area gone no selection change follows, so the editor and category
                ' controls are reset here.
                ClearAreaEditor()
                RefreshCategoryAreaState()
            End If

            SetStatus("Bereich wurde gelöscht. Betroffene Einträge bleiben erhalten.")
        End If
    End Sub

    ''' <summary>
    ''' Fills the editor under the flag so that text and checkbox changes are not treated as user
    ''' edits. Finally clears the flag even on the early Return for Nothing.
    ''' </summary>
    Private Sub LoadAreaEditor(areaItem As VaultAreaManagerItem)
        _isLoadingEditor = True
        Try
            If areaItem Is Nothing Then
                ClearAreaEditor()
                Return
            End If

            txtAreaName.Text = If(areaItem.Name, String.Empty)
            chkAreaActive.IsChecked = areaItem.IsActive
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' A cleared editor defaults to active, which a newly created area then inherits unless the
    ''' user unchecks it.
    ''' </summary>
    Private Sub ClearAreaEditor()
        txtAreaName.Text = String.Empty
        chkAreaActive.IsChecked = True
    End Sub

    ''' <summary>
    ''' Starts at -1 so that an empty list yields 0. Existing orders 0, 2 and 5 yield 6.
    ''' </summary>
    Private Function GetNextAreaSortOrder() As Integer
        Dim maxSortOrder = -1
        For Each areaItem In _areas
            If areaItem.SortOrder > maxSortOrder Then maxSortOrder = areaItem.SortOrder
        Next

        Return maxSortOrder + 1
    End Function

    ''' <summary>
    ''' Hides every category when no area is selected or the item is not a category manager item.
    ''' Otherwise it matches AreaId to the area Id ordinally, ignoring case.
    ''' </summary>
    Private Function FilterCategoryForSelectedArea(item As Object) As Boolean
        Dim categoryItem = TryCast(item, VaultCategoryManagerItem)
        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        If categoryItem Is Nothing OrElse selectedArea Is Nothing Then Return False

        Return String.Equals(categoryItem.AreaId, selectedArea.Id, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Must run after any change to the area selection. It refilters first, so IsEmpty describes
    ''' the current area before the category selection and editor are set.
    ''' </summary>
    Private Sub RefreshCategoryAreaState()
        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        _categoryView.Refresh()

        ' Category fields are usable only with an area selected, since every category needs an
        ' AreaId.
        Dim canEditCategories = selectedArea IsNot Nothing
        txtCategoryName.IsEnabled = canEditCategories
        chkCategoryActive.IsEnabled = canEditCategories
        If canEditCategories Then
            txtCategoryAreaHint.Text = "Kategorien für '" & selectedArea.Name & "'"
            If Not _categoryView.IsEmpty Then
                ' Selecting the first visible category fires the category selection handler, which
                ' loads it into the editor.
                lstCategories.SelectedIndex = 0
            Else
                lstCategories.SelectedItem = Nothing
                ClearCategoryEditor()
            End If
        Else
            txtCategoryAreaHint.Text = "Zuerst links einen Bereich auswählen."
            lstCategories.SelectedItem = Nothing
            ClearCategoryEditor()
        End If
    End Sub

    ''' <summary>
    ''' Skipped while code is driving selection. Otherwise the selected category, or a cleared
    ''' editor for Nothing, is shown.
    ''' </summary>
    Private Sub lstCategories_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoadingEditor Then Return

        Dim selectedCategory = TryCast(lstCategories.SelectedItem, VaultCategoryManagerItem)
        LoadCategoryEditor(selectedCategory)
    End Sub

    ''' <summary>
    ''' Guards against a missing area even though the fields are disabled then, because the button
    ''' itself is not disabled here.
    ''' </summary>
    Private Sub btnNewCategory_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        If selectedArea Is Nothing Then
            HeimdallDialogService.ShowWarning("Bereich auswählen",
                                              "Eine Kategorie benötigt immer einen Bereich. Bitte wähle zuerst links einen Bereich aus.",
                                              Nothing)
            Return
        End If

        ' Clears the category selection under the flag, so the next category save creates a new
        ' category in the selected area.
        _isLoadingEditor = True
        Try
            lstCategories.SelectedItem = Nothing
            ClearCategoryEditor()
        Finally
            _isLoadingEditor = False
        End Try

        txtCategoryName.Focus()
        SetStatus("Neue Kategorie für '" & selectedArea.Name & "' eingeben.")
    End Sub

    ''' <summary>
    ''' Checks run in order: an area must be selected, the trimmed name must not be empty, and the
    ''' name must be unique within that area.
    ''' </summary>
    Private Sub btnSaveCategory_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedArea = TryCast(lstAreas.SelectedItem, VaultAreaManagerItem)
        If selectedArea Is Nothing Then
            HeimdallDialogService.ShowWarning("Bereich auswählen",
                                              "Eine Kategorie benötigt immer einen Bereich. Bitte wähle zuerst links einen Bereich aus.",
                                              Nothing)
            Return
        End If

        Dim categoryName = If(txtCategoryName.Text, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(categoryName) Then
            HeimdallDialogService.ShowWarning("Kategoriename fehlt",
                                              "Bitte gib einen Namen für die Kategorie ein.",
                                              Nothing)
            txtCategoryName.Focus()
            Return
        End If

        Dim selectedCategory = TryCast(lstCategories.SelectedItem, VaultCategoryManagerItem)
        ' Uniqueness is checked per area only, so two areas may each have a category with the same
        ' name.
        Dim duplicateCategory = FindCategoryByName(selectedArea.Id, categoryName, selectedCategory)
        If duplicateCategory IsNot Nothing Then
            HeimdallDialogService.ShowWarning("Kategorie bereits vorhanden",
                                              "Im Bereich '" & selectedArea.Name & "' ist die Kategorie '" & duplicateCategory.Name & "' bereits vorhanden.",
                                              Nothing)
            Return
        End If

        ' No selected category means create. The new item is bound to the selected area's Id and
        ' takes the next SortOrder within that area only.
        If selectedCategory Is Nothing Then
            selectedCategory = New VaultCategoryManagerItem() With {
                .Id = Guid.NewGuid().ToString("D"),
                .AreaId = selectedArea.Id,
                .Name = categoryName,
                .IsActive = chkCategoryActive.IsChecked.GetValueOrDefault(True),
                .SortOrder = GetNextCategorySortOrder(selectedArea.Id),
                .CreatedAtUtc = DateTime.UtcNow,
                .UpdatedAtUtc = DateTime.UtcNow,
                .UsageCount = 0
            }
            _categories.Add(selectedCategory)
            ' The view is refreshed so the new item is in the filtered list before it is selected.
            _categoryView.Refresh()
            lstCategories.SelectedItem = selectedCategory
            SetStatus("Kategorie wurde angelegt.")
        Else
            selectedCategory.Name = categoryName
            selectedCategory.IsActive = chkCategoryActive.IsChecked.GetValueOrDefault(True)
            selectedCategory.UpdatedAtUtc = DateTime.UtcNow
            ' Re-renders the category items so the changed name and active state become visible.
            lstCategories.Items.Refresh()
            SetStatus("Kategorie wurde aktualisiert. Zugeordnete Einträge bleiben der Kategorie zugeordnet.")
        End If
    End Sub

    ''' <summary>
    ''' Skips the excluded item and categories of other areas, where the area match is ordinal and
    ''' case-insensitive. The name match uses the current culture, ignoring case.
    ''' </summary>
    Private Function FindCategoryByName(areaId As String,
                                        categoryName As String,
                                        excludedCategory As VaultCategoryManagerItem) As VaultCategoryManagerItem
        For Each categoryItem In _categories
            If categoryItem Is excludedCategory Then Continue For
            If Not String.Equals(categoryItem.AreaId, areaId, StringComparison.OrdinalIgnoreCase) Then Continue For
            If String.Equals(categoryItem.Name, categoryName, StringComparison.CurrentCultureIgnoreCase) Then Return categoryItem
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the selected category is removed; its usage count is shown in the confirmation details.
    ''' </summary>
    Private Sub btnDeleteCategory_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedCategory = TryCast(lstCategories.SelectedItem, VaultCategoryManagerItem)
        If selectedCategory Is Nothing Then
            HeimdallDialogService.ShowWarning("Keine Kategorie ausgewählt",
                                              "Bitte wähle zuerst die Kategorie aus, die gelöscht werden soll.",
                                              Nothing)
            Return
        End If

        If HeimdallDialogService.ShowQuestion("Kategorie endgültig löschen",
                                              "Die Kategorie '" & selectedCategory.Name & "' wird aus der Auswahlliste entfernt. Zugeordnete Einträge bleiben vollständig erhalten und werden anschließend als nicht zugeordnet markiert.",
                                              HeimdallDialogButtons.YesNo,
                                              "Zugeordnete Einträge: " & selectedCategory.UsageCount.ToString(),
                                              True) = HeimdallDialogResult.Yes Then
            ' The index is clamped against the filtered item count. Deleting the last of 3 visible
            ' categories selects index 1, while deleting the first selects the one that moved up.
            Dim selectedIndex = lstCategories.SelectedIndex
            _categories.Remove(selectedCategory)
            _categoryView.Refresh()

            If Not _categoryView.IsEmpty Then
                lstCategories.SelectedIndex = Math.Min(Math.Max(selectedIndex, 0), lstCategories.Items.Count - 1)
            Else
                ' With no categories left in this area, nothing is selected and the editor is
                ' reset to its defaults.
                ClearCategoryEditor()
            End If

            SetStatus("Kategorie wurde gelöscht. Betroffene Einträge bleiben erhalten.")
        End If
    End Sub

    ''' <summary>
    ''' Mirrors LoadAreaEditor. The flag mutes the selection handlers while the fields are written
    ''' and is cleared in Finally, also after the Nothing branch.
    ''' </summary>
    Private Sub LoadCategoryEditor(categoryItem As VaultCategoryManagerItem)
        _isLoadingEditor = True
        Try
            If categoryItem Is Nothing Then
                ClearCategoryEditor()
                Return
            End If

            txtCategoryName.Text = If(categoryItem.Name, String.Empty)
            chkCategoryActive.IsChecked = categoryItem.IsActive
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' Resets to an empty name and active, the defaults a new category starts from.
    ''' </summary>
    Private Sub ClearCategoryEditor()
        txtCategoryName.Text = String.Empty
        chkCategoryActive.IsChecked = True
    End Sub

    ''' <summary>
    ''' Looks only at categories of the given area, so each area counts from 0. An area whose
    ''' categories have orders 0 and 3 yields 4, and an area without categories yields 0.
    ''' </summary>
    Private Function GetNextCategorySortOrder(areaId As String) As Integer
        Dim maxSortOrder = -1
        For Each categoryItem In _categories
            If Not String.Equals(categoryItem.AreaId, areaId, StringComparison.OrdinalIgnoreCase) Then Continue For
            If categoryItem.SortOrder > maxSortOrder Then maxSortOrder = categoryItem.SortOrder
        Next

        Return maxSortOrder + 1
    End Function

    ''' <summary>
    ''' Attaches a titled tooltip to each interactive control of the window.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnClose, "Schließen",
            "Schließt das Fenster, ohne die Änderungen zu übernehmen.")
        SetHeimdallToolTip(lstAreas, "Bereiche",
            "Zeigt die vorhandenen Bereiche mit Nutzungsanzahl und Status. Wähle einen Bereich aus, um ihn zu bearbeiten.")
        SetHeimdallToolTip(txtAreaName, "Bereichsname",
            "Name des ausgewählten Bereichs oder des neu anzulegenden Bereichs.")
        SetHeimdallToolTip(chkAreaActive, "Bereich aktiv",
            "Aktive Bereiche stehen zur Auswahl. Deaktivierte Bereiche bleiben erhalten und bestehende Zuordnungen werden nicht gelöscht.")
        SetHeimdallToolTip(btnNewArea, "Neuer Bereich",
            "Leert die Bereichseingabe und bereitet einen neuen Bereich vor.")
        SetHeimdallToolTip(btnSaveArea, "Bereich übernehmen",
            "Übernimmt den eingegebenen Bereich in dieses Verwaltungsfenster. Dauerhaft bestätigt werden alle Änderungen erst mit dem unteren Button Änderungen übernehmen.")
        SetHeimdallToolTip(btnDeleteArea, "Bereich löschen",
            "Entfernt den ausgewählten Bereich und seine Kategorien aus der Struktur. Zugeordnete Einträge bleiben erhalten und werden als nicht zugeordnet markiert.")
        SetHeimdallToolTip(lstCategories, "Kategorien",
            "Zeigt die Kategorien des links ausgewählten Bereichs mit Nutzungsanzahl und Status.")
        SetHeimdallToolTip(txtCategoryName, "Kategoriename",
            "Name der ausgewählten Kategorie oder der neu anzulegenden Kategorie.")
        SetHeimdallToolTip(chkCategoryActive, "Kategorie aktiv",
            "Aktive Kategorien stehen zur Auswahl. Deaktivierte Kategorien bleiben erhalten und bestehende Zuordnungen werden nicht gelöscht.")
        SetHeimdallToolTip(btnNewCategory, "Neue Kategorie",
            "Bereitet im ausgewählten Bereich eine neue Kategorie vor.")
        SetHeimdallToolTip(btnSaveCategory, "Kategorie übernehmen",
            "Übernimmt die eingegebene Kategorie in dieses Verwaltungsfenster. Dauerhaft bestätigt werden alle Änderungen erst mit dem unteren Button Änderungen übernehmen.")
        SetHeimdallToolTip(btnDeleteCategory, "Kategorie löschen",
            "Entfernt die ausgewählte Kategorie aus der Struktur. Zugeordnete Einträge bleiben erhalten und werden als nicht zugeordnet markiert.")
        SetHeimdallToolTip(btnCancel, "Abbrechen",
            "Verwirft die Änderungen dieses Verwaltungsfensters und schließt es.")
        SetHeimdallToolTip(btnApply, "Änderungen übernehmen",
            "Bestätigt die gesamte geänderte Bereichs- und Kategorienstruktur und schließt das Fenster.")
    End Sub

    ''' <summary>
    ''' A Nothing element is skipped. The tooltip is a title and a wrapped description capped at 380
    ''' wide, styled by the TooltipTitle and TooltipText resources when found; a missing resource
    ''' leaves the default style.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement,
                                   title As String,
                                   text As String)
        If element Is Nothing Then Return

        Dim content As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim descriptionBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 380R
        }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        descriptionBlock.Style = TryCast(TryFindResource("TooltipText"), Style)
        content.Children.Add(titleBlock)
        content.Children.Add(descriptionBlock)
        element.ToolTip = New ToolTip() With {.Content = content}
        ' Lets tooltips appear on disabled controls, such as the category fields when no area is
        ' selected.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Nothing is shown as an empty status line.
    ''' </summary>
    Private Sub SetStatus(message As String)
        txtStatus.Text = If(message, String.Empty)
    End Sub

End Class
