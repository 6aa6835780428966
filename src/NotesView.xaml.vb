' Hosts the notes screen and manages the encrypted notes vault that belongs to the logged-in
' profile. The constructor and EnsureReadyForActiveProfile both lead to
' LoadVaultFromActiveProfile. That method reads the profile payload with the session root secret
' and repairs the notes file names and preferences. It then opens or creates the vault file at the
' profile's local storage path and moves its notes into the _entries collection, which the list
' shows through a filtered view. ConvertFromPayload and ConvertToPayload translate between stored
' note items and in-memory NotesEntry objects, and they resolve area and category ids against the
' current vault structure. Secret byte arrays are handed to SecureZeroSafe in Finally blocks, and
' the vault payload has its entries emptied once they are loaded, so the note contents stay in
' _entries.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Help

Partial Public Class NotesView
    Inherits UserControl

    ''' <summary>
    ''' Written into every NoteItemPayload.ItemType by ConvertToPayload.
    ''' </summary>
    Private Const NotesVaultItemType As String = "Notes"
    Private Const MaxBackupFiles As Integer = 20
    ''' <summary>
    ''' Backing store for the note list; lstNotes binds to _entriesView over this collection, not to
    ''' the collection itself.
    ''' </summary>
    Private ReadOnly _entries As New ObservableCollection(Of NotesEntry)()
    ''' <summary>
    ''' Deletion markers kept beside the entries; filled with clones of the vault's tombstones each
    ''' time entries are reloaded.
    ''' </summary>
    Private ReadOnly _tombstones As New List(Of VaultItemTombstonePayload)()
    ''' <summary>
    ''' Default collection view of _entries with FilterNotes attached, so search and area filtering
    ''' never remove items from _entries itself.
    ''' </summary>
    Private ReadOnly _entriesView As ICollectionView
    Private _currentEntry As NotesEntry
    ''' <summary>
    ''' After LoadEntriesFromCurrentVault its Entries list is empty, and the live notes exist only
    ''' in _entries.
    ''' </summary>
    Private _currentVault As NotesVaultPayload
    Private _vaultFilePath As String = String.Empty
    Private _vaultId As String = String.Empty
    Private _loadedProfilePath As String = String.Empty
    ''' <summary>
    ''' Replaced wholesale by ApplyPreferences and never mutated in place; starts as defaults so it
    ''' is non-null before any profile load.
    ''' </summary>
    Private _preferences As NotesPreferencesPayload = New NotesPreferencesPayload()
    ''' <summary>
    ''' Cleared at the start of every load attempt and set only after a vault has been opened and
    ''' its entries loaded.
    ''' </summary>
    Private _isReady As Boolean
    Private _isLoadingEditor As Boolean
    Private _isLoadingStructureControls As Boolean
    Private _hasUnsavedEditorChanges As Boolean
    Private _isSavingVault As Boolean
    Private _isResolvingPendingChanges As Boolean
    Private _isRestoringEntrySelection As Boolean
    Private _isSyncRunning As Boolean
    Private _pendingSyncAfterSave As Boolean
    ''' <summary>
    ''' When set, LoadVaultFromActiveProfile skips BeginInitialOnlineSync after a successful load.
    ''' </summary>
    Private _suppressInitialOnlineSync As Boolean
    Private _hasUnsyncedOnlineChanges As Boolean
    Private _syncOnCloseAttempted As Boolean
    Private _persistedAreaFilterId As String = String.Empty
    Private _ownerWindow As Window
    ''' <summary>
    ''' Help button that opened the slider most recently; NotesHelpSlider_Closed gives focus back to
    ''' it.
    ''' </summary>
    Private _lastHelpButton As Button
    Private _lastKnownSyncProfilePath As String = String.Empty
    Private _lastKnownSyncVaultFilePath As String = String.Empty
    Private _lastKnownSyncOnlineFileName As String = String.Empty

    Public ReadOnly Property IsReady As Boolean
        Get
            Return _isReady
        End Get
    End Property

    ''' <summary>
    ''' Remembers the sender only if it is a Button (otherwise Nothing), then shows the help page at
    ''' the given relative JSON path.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        NotesHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub SearchFilterHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Notes/SucheUndFilter.json")
    End Sub

    Private Sub StructureHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Notes/BereicheUndKategorien.json")
    End Sub

    Private Sub EditorHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Notes/NotizBearbeiten.json")
    End Sub

    Private Sub VaultHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Notes/TresorSynchronisierungUndHistorie.json")
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the triggering button once help closes; if help was opened by a
    ''' non-button, nothing is focused.
    ''' </summary>
    Private Sub NotesHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Wires load, unload and session-ending handlers before any data is loaded, so a logout during
    ''' the load is still observed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()

        AddHandler Me.Loaded, AddressOf NotesView_Loaded
        AddHandler Me.Unloaded, AddressOf NotesView_Unloaded
        AddHandler SessionManager.SessionEnding, AddressOf SessionManager_SessionEnding

        ' Resets the scope, category and area-filter combos first, so filters see a valid "Alle"
        ' option before the view is created.
        InitializeStructureControls()

        ' The filter is attached before ItemsSource is set, so the list never shows unfiltered
        ' items.
        _entriesView = CollectionViewSource.GetDefaultView(_entries)
        _entriesView.Filter = AddressOf FilterNotes
        lstNotes.ItemsSource = _entriesView

        ClearEditor()
        UpdateListStatus()

        ' Without a login the whole control is disabled and no vault is opened;
        ' EnsureReadyForActiveProfile later re-enables it.
        If Not SessionManager.IsLoggedIn Then
            txtNotesFilePath.Text = "Kein aktives Profil."
            SetStatus("Notizen gesperrt: Bitte zuerst mit einem Profil anmelden.")
            Me.IsEnabled = False
            Return
        End If

        LoadVaultFromActiveProfile()
    End Sub

    Private Sub InitializeStructureControls()
        _isLoadingStructureControls = True
        Try
            cmbScope.Items.Clear()
            cmbScope.Text = String.Empty
            cmbCategory.Items.Clear()
            cmbCategory.Text = String.Empty

            cmbAreaFilter.Items.Clear()
            cmbAreaFilter.Items.Add(New UrlAreaFilterOption(String.Empty, "Alle"))
            cmbAreaFilter.SelectedIndex = 0
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Called when the view is shown for a profile. If the loaded vault belongs to a different
    ''' profile path (compared case-insensitively), it is unloaded first. A view that is still ready
    ''' after that only re-reads preferences. Otherwise the control is re-enabled and the full vault
    ''' load runs, and its result is returned.
    ''' </summary>
    Public Function EnsureReadyForActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim profilePath As String = SessionManager.CurrentProfilePath
        If _isReady AndAlso Not String.Equals(_loadedProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
            UnloadVaultFromMemory()
        End If

        If _isReady Then
            RefreshPreferencesFromActiveProfile()
            Return True
        End If

        Me.IsEnabled = True
        Return LoadVaultFromActiveProfile()
    End Function

    ''' <summary>
    ''' Re-reads only NotesPreferences from the profile file. It returns False when there is no
    ''' session, no root secret, the load fails, or any exception is thrown. A null payload applies
    ''' default preferences, and the root secret is passed to SecureZeroSafe on every exit path.
    ''' </summary>
    Public Function RefreshPreferencesFromActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, failureReason) Then
                Return False
            End If

            ApplyPreferences(If(payload Is Nothing, Nothing, payload.NotesPreferences))
            Return True
        Catch
            Return False
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Copies the given settings into a fresh object, so later changes to the caller's payload do
    ''' not reach _preferences; null settings yield defaults. DeleteUndoSeconds must lie within 5 to
    ''' 30, and otherwise becomes 10.
    ''' </summary>
    Private Sub ApplyPreferences(settings As NotesPreferencesPayload)
        Dim safeSettings As NotesPreferencesPayload = If(settings, New NotesPreferencesPayload())
        _preferences = New NotesPreferencesPayload() With {
            .DeleteUndoEnabled = safeSettings.DeleteUndoEnabled,
            .DeleteUndoSeconds = ClampInteger(safeSettings.DeleteUndoSeconds, 5, 30, 10),
            .UnloadVaultOnLeave = safeSettings.UnloadVaultOnLeave,
            .UnloadVaultOnLogout = safeSettings.UnloadVaultOnLogout,
            .UnloadVaultOnProfileChange = safeSettings.UnloadVaultOnProfileChange,
            .SyncOnOpen = safeSettings.SyncOnOpen,
            .SyncOnClose = safeSettings.SyncOnClose,
            .SyncAfterSave = safeSettings.SyncAfterSave,
            .UseOnlineStorage = safeSettings.UseOnlineStorage,
            .UseBackupStorage = safeSettings.UseBackupStorage
        }
    End Sub

    ''' <summary>
    ''' Out-of-range values are replaced by the fallback rather than pulled to the nearest bound:
    ''' with 5, 30, 10 the input 45 gives 10, 3 gives 10, and 20 stays 20.
    ''' </summary>
    Private Shared Function ClampInteger(value As Integer, minimum As Integer, maximum As Integer, fallback As Integer) As Integer
        If value < minimum OrElse value > maximum Then
            Return fallback
        End If

        Return value
    End Function

    ''' <summary>
    ''' Full open sequence: profile payload, then name and preference repair, then vault path, then
    ''' opening or creating the vault file, then saving the profile if needed, then structure,
    ''' entries and optional sync. Each early return leaves _isReady False. A failure to decrypt an
    ''' existing file also disables the control, while the other failures only set a status.
    ''' </summary>
    Private Function LoadVaultFromActiveProfile() As Boolean
        _isReady = False

        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            SetStatus("Notizen gesperrt: Keine aktive Anmeldung.")
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim defaultFilePassword As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim vaultPayload As NotesVaultPayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("Notizen konnten nicht geladen werden: Profil-Schlüssel ist nicht verfügbar.")
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, failureReason) Then
                SetStatus("Profileinstellungen konnten nicht geladen werden: " & failureReason)
                Return False
            End If

            If payload Is Nothing Then
                SetStatus("Profileinstellungen konnten nicht geladen werden.")
                Return False
            End If

            ' Must run before ApplyPreferences and GetConfiguredVaultFileName, because it
            ' guarantees payload.Notes and NotesPreferences are non-null and fills in the .hnv
            ' file names.
            Dim payloadChanged As Boolean = EnsureNotesConfiguration(payload)
            ApplyPreferences(payload.NotesPreferences)

            _loadedProfilePath = SessionManager.CurrentProfilePath
            _vaultId = If(payload.Notes.VaultId, String.Empty).Trim()

            Dim localStoragePath As String = String.Empty
            If payload.Storage IsNot Nothing Then
                localStoragePath = If(payload.Storage.LocalStoragePath, String.Empty).Trim()
            End If
            Dim vaultFileName As String = GetConfiguredVaultFileName(payload.Notes)
            ' Empty when either the storage path or the file name is blank, which stops the load
            ' below.
            _vaultFilePath = ResolveVaultFilePath(localStoragePath, vaultFileName)
            UpdateVaultStorageDisplay()

            If String.IsNullOrWhiteSpace(_vaultFilePath) Then
                SetStatus("In den Einstellungen ist kein lokaler Speicherpfad für Notizen festgelegt.")
                Return False
            End If

            defaultFilePassword = SessionManager.GetDefaultFilePasswordBytes()
            If defaultFilePassword Is Nothing OrElse defaultFilePassword.Length = 0 Then
                ShowVaultOpenErrorDialog("Das Profil-Standardpasswort ist in der aktiven Sitzung nicht verfügbar.")
                Return False
            End If

            ' An existing file is only opened; a new file is created only when none exists, so a
            ' file that cannot be read is never overwritten.
            If File.Exists(_vaultFilePath) Then
                If Not NotesVaultFileService.LoadVaultWithPassword(_vaultFilePath, defaultFilePassword, vaultPayload, failureReason) Then
                    ShowVaultOpenErrorDialog(failureReason)
                    Me.IsEnabled = False
                    Return False
                End If
            Else
                ' A new vault reuses the id already recorded in the profile, and a new GUID is
                ' generated only when the profile has none.
                If String.IsNullOrWhiteSpace(_vaultId) Then
                    _vaultId = Guid.NewGuid().ToString("D")
                End If

                If Not NotesVaultFileService.CreateNewVaultFile(_vaultFilePath, _vaultId, defaultFilePassword, vaultPayload, failureReason) Then
                    SetStatus("Notiztresor konnte nicht erstellt werden: " & failureReason)
                    Return False
                End If

                payload.Notes.VaultId = vaultPayload.VaultId
                payloadChanged = True
            End If

            _currentVault = vaultPayload
            ' The vault file is authoritative for the id; if it differs from the profile's id
            ' (case-insensitively), the profile is updated to match.
            _vaultId = If(_currentVault?.VaultId, String.Empty).Trim()

            If Not String.Equals(payload.Notes.VaultId, _vaultId, StringComparison.OrdinalIgnoreCase) Then
                payload.Notes.VaultId = _vaultId
                payloadChanged = True
            End If

            ' A failed profile save does not abort the load. It only keeps its own status message
            ' from being replaced by the note-count message below.
            Dim profileSaveFailed = False
            If payloadChanged Then
                failureReason = Nothing
                If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, failureReason) Then
                    SetStatus("Notiztresor wurde geöffnet, aber die Profilzuordnung konnte nicht gespeichert werden: " & failureReason)
                    profileSaveFailed = True
                End If
            End If

            ' The structure must be initialised before entries, because ConvertFromPayload
            ' resolves area and category ids against it.
            InitializeStructureFromCurrentVault()
            LoadEntriesFromCurrentVault()
            UpdateVaultStorageDisplay()
            _isReady = True
            SetEditorDirty(False)

            If Not profileSaveFailed Then
                If _entries.Count = 0 Then
                    SetStatus("Notizen bereit. Der Notiztresor enthält keine Einträge.")
                Else
                    SetStatus(_entries.Count.ToString(CultureInfo.InvariantCulture) & " Notizen geladen.")
                End If
            End If

            If Not _suppressInitialOnlineSync Then
                BeginInitialOnlineSync(payload)
            End If
            Return True
        Catch ex As Exception
            SetStatus("Notizen konnten nicht geladen werden: " & ex.Message)
            Return False
        Finally
            SecureZeroSafe(defaultFilePassword)
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Derives the notes vault file names from the password-manager file names, falling back to the
    ''' existing notes names. Example: PasswordManager LocalFileName "Vault.kdbx" with an empty
    ''' OnlineFileName makes both names "Vault.hnv". It returns True when anything in the payload
    ''' was created or changed, so the caller knows to save the profile.
    ''' </summary>
    Private Function EnsureNotesConfiguration(payload As ProfilePayload) As Boolean
        Dim changed As Boolean = False

        If payload.Notes Is Nothing Then
            payload.Notes = New NotesSettingsPayload()
            changed = True
        End If

        If payload.NotesPreferences Is Nothing Then
            payload.NotesPreferences = New NotesPreferencesPayload()
            changed = True
        End If

        Dim localFileName As String = String.Empty
        Dim onlineFileName As String = String.Empty
        If payload.PasswordManager IsNot Nothing Then
            localFileName = If(payload.PasswordManager.LocalFileName, String.Empty)
            onlineFileName = If(payload.PasswordManager.OnlineFileName, String.Empty)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                onlineFileName = localFileName
            End If
        End If

        If String.IsNullOrWhiteSpace(localFileName) Then
            localFileName = payload.Notes.LocalFileName
        End If

        If String.IsNullOrWhiteSpace(onlineFileName) Then
            onlineFileName = If(String.IsNullOrWhiteSpace(payload.Notes.OnlineFileName), localFileName, payload.Notes.OnlineFileName)
        End If

        Dim notesLocalFileName As String = DeriveNotesFileName(localFileName, payload.ProfileName)
        Dim notesOnlineFileName As String = DeriveNotesFileName(onlineFileName, payload.ProfileName)

        ' Ordinal comparison, so a change that differs only in letter case still counts as a
        ' change and is saved.
        If Not String.Equals(payload.Notes.LocalFileName, notesLocalFileName, StringComparison.Ordinal) Then
            payload.Notes.LocalFileName = notesLocalFileName
            changed = True
        End If

        If Not String.Equals(payload.Notes.OnlineFileName, notesOnlineFileName, StringComparison.Ordinal) Then
            payload.Notes.OnlineFileName = notesOnlineFileName
            changed = True
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Keeps only the base name and forces the .hnv extension. Examples: "C:\x\Data.kdbx" gives
    ''' "Data.hnv"; an empty source with profile "Work" gives "Work.hnv"; both empty gives
    ''' "NotesVault.hnv".
    ''' </summary>
    Private Shared Function DeriveNotesFileName(sourceFileName As String, profileName As String) As String
        Dim baseName As String = Path.GetFileNameWithoutExtension(Path.GetFileName((If(sourceFileName, String.Empty)).Trim()))
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = Path.GetFileNameWithoutExtension((If(profileName, String.Empty)).Trim())
        End If
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "NotesVault"
        End If

        Return baseName & ".hnv"
    End Function

    ''' <summary>
    ''' Prefers the stored LocalFileName and falls back to the file part of LocalFilePath; both are
    ''' normalised to .hnv.
    ''' </summary>
    Private Shared Function GetConfiguredVaultFileName(settings As NotesSettingsPayload) As String
        If settings Is Nothing Then
            Return String.Empty
        End If

        Dim configuredFileName As String = NormalizeVaultFileName(settings.LocalFileName)
        If Not String.IsNullOrWhiteSpace(configuredFileName) Then
            Return configuredFileName
        End If

        If Not String.IsNullOrWhiteSpace(settings.LocalFilePath) Then
            Return NormalizeVaultFileName(Path.GetFileName(settings.LocalFilePath))
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the online name when it is set, and otherwise the same name as the local vault.
    ''' </summary>
    Private Shared Function GetConfiguredOnlineVaultFileName(settings As NotesSettingsPayload) As String
        If settings Is Nothing Then
            Return String.Empty
        End If

        Dim configured As String = NormalizeVaultFileName(settings.OnlineFileName)
        If Not String.IsNullOrWhiteSpace(configured) Then
            Return configured
        End If

        Return GetConfiguredVaultFileName(settings)
    End Function

    ''' <summary>
    ''' Strips any directory and swaps the extension: " notes.txt " gives "notes.hnv". A name
    ''' without a base part, such as ".hnv", gives an empty string.
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String
        Dim fileName As String = Path.GetFileName((If(value, String.Empty)).Trim())
        If String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
        If String.IsNullOrWhiteSpace(baseName) Then
            Return String.Empty
        End If

        Return baseName & ".hnv"
    End Function

    ''' <summary>
    ''' Example: storage "D:\Data " and name "x.dat" give "D:\Data\x.hnv"; a blank input on either
    ''' side gives an empty path.
    ''' </summary>
    Private Shared Function ResolveVaultFilePath(localStoragePath As String, vaultFileName As String) As String
        If String.IsNullOrWhiteSpace(localStoragePath) OrElse String.IsNullOrWhiteSpace(vaultFileName) Then
            Return String.Empty
        End If

        Return Path.Combine(localStoragePath.Trim(), NormalizeVaultFileName(vaultFileName))
    End Function

    ''' <summary>
    ''' A null reason is shown as "Unbekannter Fehler."; the owner argument is passed as Nothing.
    ''' </summary>
    Private Sub ShowVaultOpenErrorDialog(failureReason As String)
        HeimdallDialogService.ShowError(
            "Notiztresor konnte nicht geöffnet werden",
            "Die sichere Notizen-Datei konnte nicht entschlüsselt oder geprüft werden." & Environment.NewLine & Environment.NewLine &
            If(failureReason, "Unbekannter Fehler."),
            Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds the in-memory lists from _currentVault. Sensitive data in the old entries is
    ''' cleared before they are dropped. Tombstones are copied as clones, so the view and the vault
    ''' never share tombstone instances.
    ''' </summary>
    Private Sub LoadEntriesFromCurrentVault()
        ClearAllEntrySensitiveData()
        _entries.Clear()
        _tombstones.Clear()

        If _currentVault Is Nothing Then
            RefreshEntryView()
            ClearEditor()
            UpdateListStatus()
            Return
        End If

        If _currentVault.Tombstones IsNot Nothing Then
            For Each tombstone As VaultItemTombstonePayload In _currentVault.Tombstones
                Dim clonedTombstone As VaultItemTombstonePayload = CloneTombstone(tombstone)
                If clonedTombstone IsNot Nothing Then
                    _tombstones.Add(clonedTombstone)
                End If
            Next
        End If

        ' The Finally block runs even if a conversion throws. It wipes the vault's note payloads,
        ' leaves its Entries empty, and gives it fresh tombstone clones, so the vault object holds
        ' no note contents afterwards.
        If _currentVault.Entries IsNot Nothing Then
            Try
                For Each item As NoteItemPayload In _currentVault.Entries
                    ' Null items in the stored list are skipped rather than turned into empty
                    ' notes.
                    If item Is Nothing Then
                        Continue For
                    End If

                    _entries.Add(ConvertFromPayload(item))
                Next
            Finally
                NotesVaultFileService.ClearSensitiveData(_currentVault)
                _currentVault.Entries = New List(Of NoteItemPayload)()
                _currentVault.Tombstones = _tombstones.Select(Function(t) CloneTombstone(t)).ToList()
            End Try
        End If

        RefreshEntryView()
        ClearEditor()
        UpdateListStatus()
    End Sub

    ''' <summary>
    ''' An unparsable id gets a new GUID. A missing CreatedAtUtc (MinValue) becomes now, and a
    ''' missing UpdatedAtUtc takes the created time. A category whose AreaId differs from the item's
    ''' area (case-insensitively) is ignored, so the note keeps only its snapshot name.
    ''' </summary>
    Private Function ConvertFromPayload(item As NoteItemPayload) As NotesEntry
        Dim id As Guid
        If Not Guid.TryParse(item.Id, id) Then
            id = Guid.NewGuid()
        End If

        Dim createdAtUtc As DateTime = If(item.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, item.CreatedAtUtc)
        Dim updatedAtUtc As DateTime = If(item.UpdatedAtUtc = DateTime.MinValue, createdAtUtc, item.UpdatedAtUtc)
        Dim area As VaultAreaDefinition = FindAreaById(item.AreaId)
        Dim category As VaultCategoryDefinition = FindCategoryById(item.CategoryId)
        If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, item.AreaId, StringComparison.OrdinalIgnoreCase) Then
            category = Nothing
        End If

        ' Live area and category names win over the stored snapshots; the missing flags are set
        ' only when an id was stored but no definition matches it.
        Dim entry As New NotesEntry() With {
            .Id = id,
            .AreaId = If(item.AreaId, String.Empty),
            .Scope = If(area IsNot Nothing, area.Name, If(String.IsNullOrWhiteSpace(item.AreaNameSnapshot), "Nicht zugeordnet", item.AreaNameSnapshot)),
            .IsAreaMissing = area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.AreaId),
            .CategoryId = If(item.CategoryId, String.Empty),
            .Category = If(category Is Nothing, If(item.CategoryNameSnapshot, String.Empty), category.Name),
            .IsCategoryMissing = category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.CategoryId),
            .Title = If(item.Title, String.Empty),
            .CreatedAtUtc = createdAtUtc,
            .UpdatedAtUtc = updatedAtUtc
        }
        entry.SetContentBytes(item.ContentUtf8)
        Return entry
    End Function

    ''' <summary>
    ''' Stores the current area and category names as snapshots next to their ids, so
    ''' ConvertFromPayload can still show them after those definitions are deleted; the note body is
    ''' taken through GetContentBytesCopy.
    ''' </summary>
    Private Shared Function ConvertToPayload(entry As NotesEntry) As NoteItemPayload
        Return New NoteItemPayload() With {
            .Id = entry.Id.ToString("D"),
            .ItemType = NotesVaultItemType,
            .AreaId = If(entry.AreaId, String.Empty),
            .AreaNameSnapshot = If(entry.Scope, String.Empty),
            .CategoryId = If(entry.CategoryId, String.Empty),
            .CategoryNameSnapshot = If(entry.Category, String.Empty),
            .Title = If(entry.Title, String.Empty),
            .ContentUtf8 = entry.GetContentBytesCopy(),
            .CreatedAtUtc = entry.CreatedAtUtc,
            .UpdatedAtUtc = entry.UpdatedAtUtc
        }
    End Function

End Class
