' Tracks whether the entry editor holds unsaved edits, keeps entries in step with their area and
' category definitions, records deleted entries as tombstones, and runs the view's load, unload
' and session-end lifecycle. Editor controls report edits through MarkEditorDirty. That sets
' _hasUnsavedEditorChanges via SetEditorDirty, and UpdateSaveStateVisual turns this flag, together
' with the saving, ready and online-prepare flags, into footer text and button enablement. Before
' the host window closes, TryResolvePendingEditorChanges lets the user save, discard or stay.
' Loaded hooks the host window's Closing event, while Unloaded and session end may call
' UnloadVaultFromMemory, which wipes entries, tombstones and the vault and clears the ready flag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Controls
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerView
    Inherits System.Windows.Controls.UserControl

#Region "Private Methods"

#Region "Area/Category"

    ''' <summary>
    ''' Counts entries per area id, case-insensitively, skipping null entries and blank ids. For
    ''' example, ids "A", "a", "B" give A→2 and B→1; the key keeps the casing seen first. An area
    ''' that no entry uses is absent from the result rather than mapped to zero.
    ''' </summary>
    Private Function BuildAreaUsageCounts() As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For Each entry In _entries
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.AreaId) Then Continue For

            If result.ContainsKey(entry.AreaId) Then
                result(entry.AreaId) += 1
            Else
                result(entry.AreaId) = 1
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Works like the area count but is keyed only by CategoryId, so the count does not consider
    ''' which area the entry belongs to. Null entries and blank category ids are skipped.
    ''' </summary>
    Private Function BuildCategoryUsageCounts() As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For Each entry In _entries
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.CategoryId) Then Continue For

            If result.ContainsKey(entry.CategoryId) Then
                result(entry.CategoryId) += 1
            Else
                result(entry.CategoryId) = 1
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Re-resolves each entry's area and category by id after the structure changed, copying the
    ''' current names into Scope and Category. A missing flag is set only when the id is non-blank
    ''' but not found; a blank id is never flagged. When nothing is found, Scope and Category keep
    ''' their previous text.
    ''' </summary>
    Private Sub RefreshEntryDefinitionsAfterStructureChange()
        For Each entry In _entries
            If entry Is Nothing Then Continue For

            Dim area = FindAreaById(entry.AreaId)
            If area Is Nothing Then
                entry.IsAreaMissing = Not String.IsNullOrWhiteSpace(entry.AreaId)
            Else
                entry.Scope = If(area.Name, String.Empty)
                entry.IsAreaMissing = False
            End If

            Dim category = FindCategoryById(entry.CategoryId)
            ' A category is accepted only if it belongs to the entry's own area (compared
            ' case-insensitively). For example, a category found by id whose AreaId differs from
            ' entry.AreaId is treated as not found, so IsCategoryMissing becomes True and Category
            ' is left unchanged.
            If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, entry.AreaId, StringComparison.OrdinalIgnoreCase) Then
                category = Nothing
            End If

            If category Is Nothing Then
                entry.IsCategoryMissing = Not String.IsNullOrWhiteSpace(entry.CategoryId)
            Else
                entry.Category = If(category.Name, String.Empty)
                entry.IsCategoryMissing = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new definition with the six listed properties assigned, so setting properties on
    ''' the copy does not alter the source object. A null input gives Nothing.
    ''' </summary>
    Private Shared Function CloneArea(area As VaultAreaDefinition) As VaultAreaDefinition
        If area Is Nothing Then Return Nothing
        Return New VaultAreaDefinition() With {
        .Id = area.Id,
        .Name = area.Name,
        .IsActive = area.IsActive,
        .SortOrder = area.SortOrder,
        .CreatedAtUtc = area.CreatedAtUtc,
        .UpdatedAtUtc = area.UpdatedAtUtc
    }
    End Function

    ''' <summary>
    ''' Same copy pattern as CloneArea, including AreaId; null in gives Nothing out.
    ''' </summary>
    Private Shared Function CloneCategory(category As VaultCategoryDefinition) As VaultCategoryDefinition
        If category Is Nothing Then Return Nothing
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
    ''' Copies while normalizing: a null Id becomes an empty string and a blank ItemType becomes
    ''' PasswordVaultItemType. The two timestamps are copied unchanged.
    ''' </summary>
    Private Shared Function CloneTombstone(tombstone As VaultItemTombstonePayload) As VaultItemTombstonePayload
        If tombstone Is Nothing Then Return Nothing
        Return New VaultItemTombstonePayload() With {
        .Id = If(tombstone.Id, String.Empty),
        .ItemType = If(String.IsNullOrWhiteSpace(tombstone.ItemType), PasswordVaultItemType, tombstone.ItemType),
        .DeletedAtUtc = tombstone.DeletedAtUtc,
        .SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
    }
    End Function

    ''' <summary>
    ''' DateTime.MinValue is treated as "no time given" and replaced by the current UTC time. The id
    ''' uses the "D" GUID format, for example 8-4-4-4-12 hex digits with hyphens, so it matches the
    ''' form AddOrUpdateTombstone and RemoveTombstone compare against. SourceUpdatedAtUtc keeps the
    ''' entry's last update time.
    ''' </summary>
    Private Shared Function CreateTombstoneFromEntry(entry As PasswordManagerEntry, deletedAtUtc As DateTime) As VaultItemTombstonePayload
        If entry Is Nothing Then Return Nothing
        If deletedAtUtc = DateTime.MinValue Then deletedAtUtc = DateTime.UtcNow
        Return New VaultItemTombstonePayload() With {
        .Id = entry.Id.ToString("D"),
        .ItemType = PasswordVaultItemType,
        .DeletedAtUtc = deletedAtUtc,
        .SourceUpdatedAtUtc = entry.UpdatedAtUtc
    }
    End Function

    ''' <summary>
    ''' Inserts or updates a tombstone keyed by its normalized GUID. A null tombstone or an id that
    ''' does not parse as a GUID is ignored without error. A braced id such as "{…}" parses and is
    ''' stored in "D" form. When a match exists, it is updated in place, the passed object is not
    ''' stored, and ItemType is forced to the password type.
    ''' </summary>
    Private Sub AddOrUpdateTombstone(tombstone As VaultItemTombstonePayload)
        Dim parsedId As Guid
        If tombstone IsNot Nothing AndAlso Guid.TryParse(tombstone.Id, parsedId) Then
            Dim normalizedId As String = parsedId.ToString("D")
            Dim existing = _tombstones.FirstOrDefault(Function(item) String.Equals(item.Id, normalizedId, StringComparison.OrdinalIgnoreCase))
            If existing Is Nothing Then
                tombstone.Id = normalizedId
                _tombstones.Add(tombstone)
            Else
                existing.ItemType = PasswordVaultItemType
                existing.DeletedAtUtc = tombstone.DeletedAtUtc
                existing.SourceUpdatedAtUtc = tombstone.SourceUpdatedAtUtc
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every tombstone whose id equals the entry's "D"-form id, ignoring case. An id stored
    ''' in another textual form, such as with braces, would not match.
    ''' </summary>
    Private Sub RemoveTombstone(entryId As Guid)
        Dim normalizedId As String = entryId.ToString("D")
        _tombstones.RemoveAll(Function(item) String.Equals(item.Id, normalizedId, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Copies only PreferredAreaFilterId, mapping null to an empty string. A null input yields a
    ''' new default settings object rather than Nothing, so callers always receive an instance.
    ''' </summary>
    Private Shared Function CloneVaultSettings(settings As PasswordVaultSettingsPayload) As PasswordVaultSettingsPayload
        If settings Is Nothing Then Return New PasswordVaultSettingsPayload()
        Return New PasswordVaultSettingsPayload() With {
        .PreferredAreaFilterId = If(settings.PreferredAreaFilterId, String.Empty)
    }
    End Function

#End Region

#Region "Editor"

    ''' <summary>
    ''' Wires every editor control to change tracking. The PIN, TOTP and recovery-code boxes use
    ''' their own handlers. For the editable combo boxes, the routed TextChanged event from the
    ''' inner text box is subscribed with handledEventsToo set to True, so typed text still counts
    ''' even when the event was already marked handled. Only cmbCategory also reports selection
    ''' changes.
    ''' </summary>
    Private Sub InitializeEditorChangeTracking()
        AddHandler txtTitle.TextChanged, AddressOf EditorField_TextChanged
        AddHandler txtUserName.TextChanged, AddressOf EditorField_TextChanged
        AddHandler txtEmail.TextChanged, AddressOf EditorField_TextChanged
        AddHandler txtUrl.TextChanged, AddressOf EditorField_TextChanged
        AddHandler txtPin.TextChanged, AddressOf txtPin_TextChanged
        AddHandler txtTotpSecret.TextChanged, AddressOf txtTotpSecret_TextChanged
        AddHandler txtRecoveryCodes.TextChanged, AddressOf txtRecoveryCodes_TextChanged
        AddHandler txtNotes.TextChanged, AddressOf EditorField_TextChanged
        cmbScope.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf EditorField_TextChanged), True)
        cmbCategory.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf EditorField_TextChanged), True)
        AddHandler cmbCategory.SelectionChanged, AddressOf EditorComboBox_SelectionChanged
    End Sub

    Private Sub EditorField_TextChanged(sender As Object, e As TextChangedEventArgs)
        MarkEditorDirty()
    End Sub

    Private Sub EditorComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        MarkEditorDirty()
    End Sub

    ''' <summary>
    ''' Edits are ignored while the editor or structure controls are being filled, while a save
    ''' prompt is open, and before the view is ready, so filling the fields from code does not count
    ''' as an edit. A new entry whose fields are all empty clears the flag instead, so typing and
    ''' then deleting the text returns the editor to clean.
    ''' </summary>
    Private Sub MarkEditorDirty()
        If _isLoadingEditor OrElse _isLoadingStructureControls OrElse _isResolvingPendingChanges OrElse Not _isReady Then Return
        If IsEmptyNewEntryEditor() Then
            SetEditorDirty(False)
            Return
        End If
        SetEditorDirty(True)
    End Sub

    ''' <summary>
    ''' Returns True only when no existing entry is loaded, all checked text fields are blank or
    ''' whitespace, all four secret byte buffers are null or zero-length, and the category text is
    ''' blank. The cmbScope text is not checked, so choosing an area alone still counts as empty.
    ''' </summary>
    Private Function IsEmptyNewEntryEditor() As Boolean
        If _currentEntry IsNot Nothing Then Return False
        If Not String.IsNullOrWhiteSpace(txtTitle.Text) Then Return False
        If Not String.IsNullOrWhiteSpace(txtUserName.Text) Then Return False
        If Not String.IsNullOrWhiteSpace(txtEmail.Text) Then Return False
        If Not String.IsNullOrWhiteSpace(txtUrl.Text) Then Return False
        If Not String.IsNullOrWhiteSpace(txtNotes.Text) Then Return False
        If _passwordPlainBytes IsNot Nothing AndAlso _passwordPlainBytes.Length > 0 Then Return False
        If _pinPlainBytes IsNot Nothing AndAlso _pinPlainBytes.Length > 0 Then Return False
        If _totpPlainBytes IsNot Nothing AndAlso _totpPlainBytes.Length > 0 Then Return False
        If _recoveryPlainBytes IsNot Nothing AndAlso _recoveryPlainBytes.Length > 0 Then Return False
        If Not String.IsNullOrWhiteSpace(GetComboBoxText(cmbCategory)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Each change to the dirty flag passes through here, so the footer text and buttons are
    ''' refreshed together with it.
    ''' </summary>
    Private Sub SetEditorDirty(isDirty As Boolean)
        _hasUnsavedEditorChanges = isDirty
        UpdateSaveStateVisual()
    End Sub

    ''' <summary>
    ''' Text is chosen in a fixed priority: saving, then unsaved changes, then saved with the last
    ''' save time, then plain saved. For example, saving while dirty shows the saving text. Leaves
    ''' the view unchanged when the footer text block does not exist yet.
    ''' </summary>
    Private Sub UpdateSaveStateVisual()
        If txtSaveState Is Nothing Then Return

        Dim stateText As String
        Dim resourceKey As String = String.Empty
        Dim fallbackBrush As Brush = Nothing

        If _isSavingVault Then
            stateText = "Speichern läuft …"
            resourceKey = "BrushTextSecondary"
        ElseIf _hasUnsavedEditorChanges Then
            stateText = "Änderungen offen"
            fallbackBrush = New SolidColorBrush(Color.FromRgb(&HC7, &H96, &H55))
        ElseIf _lastVaultSaveLocal.HasValue Then
            stateText = "Gespeichert · " & _lastVaultSaveLocal.Value.ToString("HH:mm:ss")
            fallbackBrush = New SolidColorBrush(Color.FromRgb(&H6F, &HCF, &H97))
        Else
            stateText = "Gespeichert"
            fallbackBrush = New SolidColorBrush(Color.FromRgb(&H6F, &HCF, &H97))
        End If

        txtSaveState.Text = stateText
        ' A fallback brush wins whenever one is set, so the resource lookup happens only in the
        ' saving branch. If that resource is not found, the current foreground stays as it is.
        Dim foregroundBrush As Brush = If(fallbackBrush, TryCast(TryFindResource(resourceKey), Brush))
        If foregroundBrush IsNot Nothing Then
            txtSaveState.Foreground = foregroundBrush
        End If

        If btnSaveEntry IsNot Nothing Then
            ' Button enablement is computed only here. Changes to _isReady, _isSavingVault or
            ' _isInitialOnlinePrepareRunning therefore show up on the buttons only after this
            ' method runs again.
            btnSaveEntry.IsEnabled = _isReady AndAlso Not _isSavingVault
        End If
        If btnManualOnlineSync IsNot Nothing Then
            ' Manual sync also needs preferences that are loaded and have online storage enabled.
            ' Delete-history cleanup below needs only the ready, saving and prepare conditions.
            btnManualOnlineSync.IsEnabled = _isReady AndAlso Not _isSavingVault AndAlso Not _isInitialOnlinePrepareRunning AndAlso _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage
        End If
        If btnCleanupDeleteHistory IsNot Nothing Then
            btnCleanupDeleteHistory.IsEnabled = _isReady AndAlso Not _isSavingVault AndAlso Not _isInitialOnlinePrepareRunning
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the caller may go ahead. If the editor is clean, or a prompt is already
    ''' open, it returns at once, which prevents a second, nested dialog if, for example, Closing
    ''' fires again during the prompt. An empty new entry counts as clean. actionDescription is
    ''' inserted into the question sentence.
    ''' </summary>
    Private Function TryResolvePendingEditorChanges(actionDescription As String) As Boolean
        If Not _hasUnsavedEditorChanges OrElse _isResolvingPendingChanges Then Return True

        If IsEmptyNewEntryEditor() Then
            SetEditorDirty(False)
            Return True
        End If

        ' While this flag is set, MarkEditorDirty ignores edits, including any raised during the
        ' save. The Finally block clears the flag even when the save throws.
        _isResolvingPendingChanges = True
        Try
            Dim decision = HeimdallDialogService.ShowQuestion(
                "Ungespeicherte Änderungen",
                "Der aktuell bearbeitete Eintrag enthält ungespeicherte Änderungen." & Environment.NewLine & Environment.NewLine &
                "Möchtest du die Änderungen speichern, bevor du " & actionDescription & "?" & Environment.NewLine & Environment.NewLine &
                "Ja: speichern" & Environment.NewLine &
                "Nein: Änderungen verwerfen" & Environment.NewLine &
                "Abbrechen: im Editor bleiben",
                HeimdallDialogButtons.YesNoCancel,
                Nothing,
                False)

            Select Case decision
                Case HeimdallDialogResult.Yes
                    ' After saving, the caller may go ahead only if the save actually cleared the
                    ' dirty flag. A save that did not complete leaves the flag set, so False is
                    ' returned and the editor stays open.
                    SaveCurrentEntry()
                    Return Not _hasUnsavedEditorChanges
                Case HeimdallDialogResult.No
                    SetEditorDirty(False)
                    Return True
                ' Cancel, and any other dialog result, keeps the user in the editor.
                Case Else
                    Return False
            End Select
        Finally
            _isResolvingPendingChanges = False
        End Try
    End Function

    Public Function CanCloseOrNavigateAway() As Boolean
        Return TryResolvePendingEditorChanges("den Passwortmanager verlässt")
    End Function

    ''' <summary>
    ''' Returns the vault file's last write time in local time. It returns Nothing when the path is
    ''' blank, the file does not exist, or the file system call throws.
    ''' </summary>
    Private Function GetVaultLastWriteTimeLocal() As DateTime?
        Try
            If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not IO.File.Exists(_vaultFilePath) Then Return Nothing
            Return IO.File.GetLastWriteTime(_vaultFilePath)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cancels the window close when the user chooses Cancel or when a chosen save leaves changes
    ''' pending.
    ''' </summary>
    Private Sub OwnerWindow_Closing(sender As Object, e As CancelEventArgs)
        If Not CanCloseOrNavigateAway() Then e.Cancel = True
    End Sub

    Private Sub ClearAllEntrySensitiveData()
        For Each entry In _entries
            entry?.ClearAllData()
        Next
    End Sub

    ''' <summary>
    ''' Loaded can run more than once. The Closing handler moves only when the host window has
    ''' changed, and it is removed from the old window first, so a single window never prompts
    ''' twice.
    ''' </summary>
    Private Sub PasswordManagerView_Loaded(sender As Object, e As RoutedEventArgs)
        Dim hostWindow As Window = Window.GetWindow(Me)
        If hostWindow IsNot Nothing AndAlso Not ReferenceEquals(hostWindow, _ownerWindow) Then
            If _ownerWindow IsNot Nothing Then RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
            _ownerWindow = hostWindow
            AddHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
        End If
        UpdateSaveStateVisual()
        If SessionManager.IsLoggedIn Then
            EnsureReadyForActiveProfile()
        End If
    End Sub

    ''' <summary>
    ''' The generator slider is always collapsed. The Closing handler is detached and the vault
    ''' unloaded only when UnloadVaultOnLeave is set; otherwise the handler stays, so closing the
    ''' window still prompts.
    ''' </summary>
    Private Sub PasswordManagerView_Unloaded(sender As Object, e As RoutedEventArgs)
        PasswordManagerPasswordGeneratorSlider.Visibility = Visibility.Collapsed
        If _preferences.UnloadVaultOnLeave Then
            If _ownerWindow IsNot Nothing Then
                RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
                _ownerWindow = Nothing
            End If
            UnloadVaultFromMemory()
        End If
    End Sub

    ''' <summary>
    ''' A profile change uses its own preference, and every other end reason falls back to the
    ''' logout preference.
    ''' </summary>
    Private Sub SessionManager_SessionEnding(reason As SessionEndReason)
        Dim shouldUnload As Boolean
        Select Case reason
            Case SessionEndReason.ProfileChange
                shouldUnload = _preferences.UnloadVaultOnProfileChange
            Case Else
                shouldUnload = _preferences.UnloadVaultOnLogout
        End Select
        If shouldUnload Then UnloadVaultFromMemory()
    End Sub

    ''' <summary>
    ''' Drops all vault state without asking about pending edits. Each entry's sensitive data is
    ''' cleared before the list is emptied, and the vault's sensitive data before its reference is
    ''' dropped, so the data is wiped rather than only left unreferenced. Clearing _isReady makes
    ''' MarkEditorDirty ignore edits, and the final SetEditorDirty call refreshes the buttons under
    ''' the new not-ready state.
    ''' </summary>
    Public Sub UnloadVaultFromMemory()
        ClearEditor()
        ClearAllEntrySensitiveData()
        _entries.Clear()
        _tombstones.Clear()
        PasswordVaultFileService.ClearSensitiveData(_currentVault)
        _currentVault = Nothing
        _currentEntry = Nothing
        _vaultId = String.Empty
        UpdateVaultIdDisplay()
        _vaultFilePath = String.Empty
        _loadedProfilePath = String.Empty
        _isReady = False
        _lastVaultSaveLocal = Nothing
        SetEditorDirty(False)
        UpdateListStatus()
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(txtSearch, "Einträge durchsuchen", "Durchsucht Titel, Bereich, Kategorie, Benutzername, E-Mail, URL und Notizen.")
        SetHeimdallToolTip(btnClearSearch, "Suche leeren", "Entfernt den Suchtext und zeigt wieder alle Einträge des gewählten Bereichs.")

        SetHeimdallToolTip(cmbAreaFilter, "Bereich filtern", "Legt fest, welche Bereiche in der Liste angezeigt werden. Die Auswahl wird als Startfilter gespeichert.")
        SetHeimdallToolTip(btnNewEntry, "Neuen Eintrag anlegen", "Leert die Eingabefelder und bereitet einen neuen Passwort-Eintrag vor.")

        SetHeimdallToolTip(cmbScope, "Bereich auswählen", "Ordnet den Eintrag einem Bereich zu. Ein neuer Bereich kann direkt eingetragen werden.")
        SetHeimdallToolTip(btnManageAreas, "Bereiche und Kategorien verwalten", "Öffnet die Verwaltung für Bereiche und Kategorien des Passworttresors.")
        SetHeimdallToolTip(cmbCategory, "Kategorie auswählen", "Ordnet den Eintrag einer Kategorie des gewählten Bereichs zu. Eine neue Kategorie kann direkt eingetragen werden.")
        SetHeimdallToolTip(btnManageCategories, "Bereiche und Kategorien verwalten", "Öffnet die Verwaltung für Bereiche und Kategorien des Passworttresors.")

        SetHeimdallToolTip(btnCopyUserName, "Benutzername kopieren", "Kopiert den Benutzernamen in die Zwischenablage.")
        SetHeimdallToolTip(btnCopyEmail, "E-Mail-Adresse kopieren", "Kopiert die E-Mail-Adresse in die Zwischenablage.")
        SetHeimdallToolTip(btnOpenUrl, "Webseite öffnen", "Öffnet die hinterlegte URL mit dem Standardbrowser.")
        SetHeimdallToolTip(btnCopyUrl, "URL kopieren", "Kopiert die hinterlegte URL in die Zwischenablage.")

        SetHeimdallToolTip(btnTogglePin, "PIN anzeigen oder verbergen", "Schaltet zwischen verdeckter und sichtbarer Darstellung der PIN um.")
        SetHeimdallToolTip(btnCopyPin, "PIN kopieren", "Kopiert die PIN in die Zwischenablage. Die automatische Bereinigung richtet sich nach den Passwortmanager-Einstellungen.")

        SetHeimdallToolTip(btnTogglePassword, "Passwort anzeigen oder verbergen", "Schaltet zwischen verdeckter und sichtbarer Darstellung des Passworts um.")
        SetHeimdallToolTip(btnGeneratePassword, "Passwort generieren", "Öffnet den Heimdall-Passwortgenerator. Erst 'Automatisch einfügen' übernimmt das erzeugte Passwort in diesen Eintrag.")
        SetHeimdallToolTip(btnCopyPassword, "Passwort kopieren", "Kopiert das Passwort in die Zwischenablage. Die automatische Bereinigung richtet sich nach den Passwortmanager-Einstellungen.")

        SetHeimdallToolTip(btnToggleTotp, "TOTP-Schlüssel anzeigen oder verbergen", "Schaltet zwischen verdeckter und sichtbarer Darstellung des TOTP-Schlüssels um.")
        SetHeimdallToolTip(btnCopyTotp, "TOTP-Schlüssel kopieren", "Kopiert den TOTP-Schlüssel in die Zwischenablage. Die automatische Bereinigung richtet sich nach den Passwortmanager-Einstellungen.")

        SetHeimdallToolTip(btnToggleRecoveryCodes, "Wiederherstellungscodes anzeigen oder verbergen", "Schaltet zwischen verdeckter und sichtbarer Darstellung der Wiederherstellungscodes um.")
        SetHeimdallToolTip(btnCopyRecoveryCodes, "Wiederherstellungscodes kopieren", "Kopiert die Wiederherstellungscodes in die Zwischenablage. Die automatische Bereinigung richtet sich nach den Passwortmanager-Einstellungen.")

        SetHeimdallToolTip(btnSaveEntry, "Eintrag speichern", "Speichert den aktuellen Eintrag verschlüsselt im Passworttresor.")
        SetHeimdallToolTip(btnManualOnlineSync, "Online synchronisieren", "Synchronisiert den lokalen Passworttresor mit dem eingerichteten Online-Speicher.")
        SetHeimdallToolTip(btnCleanupDeleteHistory, "Löschhistorie bereinigen", "Bereinigt die Löschhistorie des Passworttresors unter Beachtung der aktiven Synchronisierung.")
        SetHeimdallToolTip(btnDuplicateEntry, "Eintrag duplizieren", "Erstellt aus dem ausgewählten Eintrag eine bearbeitbare Kopie.")
        SetHeimdallToolTip(btnDeleteEntry, "Eintrag löschen", "Löscht den ausgewählten Eintrag aus dem Passworttresor. Die Wiederherstellungsfrist richtet sich nach den Passwortmanager-Einstellungen.")
        SetHeimdallToolTip(btnClearEditor, "Eingabefelder leeren", "Leert nur die Eingabefelder. Ein bereits gespeicherter Eintrag wird dadurch nicht gelöscht.")
    End Sub

    ''' <summary>
    ''' Builds a tooltip from a title and a wrapped description, limited to 360 units wide. The two
    ''' styles are looked up as resources; a missing style leaves the default look. Tooltips also
    ''' show on disabled controls, so a button greyed out, for example during saving, still explains
    ''' itself. A null element is ignored.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return
        Dim content As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim descriptionBlock As New TextBlock() With {.Text = text, .Margin = New Thickness(0, 6, 0, 0), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 360}
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        descriptionBlock.Style = TryCast(TryFindResource("TooltipText"), Style)
        content.Children.Add(titleBlock)
        content.Children.Add(descriptionBlock)
        element.ToolTip = New ToolTip() With {.Content = content}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return

        Dim entryAssembly = System.Reflection.Assembly.GetEntryAssembly()
        ' GetEntryAssembly can return Nothing, for example when the code is not started from a
        ' managed executable, so the executing assembly is used instead.
        If entryAssembly Is Nothing Then entryAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim assemblyVersion = entryAssembly.GetName().Version
        txtFooterVersion.Text = If(assemblyVersion Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(assemblyVersion)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim parts As New List(Of Integer) From {version.Major, version.Minor}
        If version.Build > 0 OrElse version.Revision > 0 Then parts.Add(Math.Max(0, version.Build))
        If version.Revision > 0 Then parts.Add(version.Revision)
        Return String.Join(".", parts)
    End Function

    Private Sub UpdateVaultIdDisplay()
        If txtFooterVaultId Is Nothing Then Return
        txtFooterVaultId.Text = If(String.IsNullOrWhiteSpace(_vaultId), "Tresor-ID: —", "Tresor-ID: " & _vaultId)
    End Sub

    Private Sub SetStatus(message As String)
        If txtFooterStatus IsNot Nothing Then txtFooterStatus.Text = message
    End Sub

    ''' <summary>
    ''' isReady selects both the status text and the accent brush resource. If the brush is not
    ''' found, the accent background stays as it is.
    ''' </summary>
    Private Sub SetReadyState(isReady As Boolean)

        If txtStartZoneStatus IsNot Nothing Then
            txtStartZoneStatus.Text = If(isReady, "Eintrag bereit.", "Bereit für einen neuen Eintrag.")
        End If

        If bdStartZoneAccent IsNot Nothing Then
            Dim resourceKey As String = If(isReady, "BrushStartZoneAccentReady", "BrushStartZoneAccentNotReady")
            Dim brush = TryCast(TryFindResource(resourceKey), Brush)
            If brush IsNot Nothing Then bdStartZoneAccent.Background = brush
        End If

    End Sub

    ''' <summary>
    ''' A blank or whitespace title becomes a fixed default copy name. Any other title gets the
    ''' suffix appended, for example "Bank" becomes "Bank - Kopie".
    ''' </summary>
    Private Shared Function MakeCopyTitle(title As String) As String
        If String.IsNullOrWhiteSpace(title) Then Return "Neuer Eintrag - Kopie"
        Return title & " - Kopie"
    End Function


#End Region

#End Region

End Class
