' Loads the URL vault that belongs to the logged-in profile and shows its entries in a filtered
' list. The constructor wires events, resets the area and category combo boxes and binds the list
' to a filtered view, then calls LoadVaultFromActiveProfile if a session exists. That loader reads
' the profile with a copy of the root secret and normalizes its URL settings, then opens or
' creates the vault file. It writes any changed mapping back to the profile and converts the vault
' items into UrlEntry objects. The fields _isReady, _loadedProfilePath, _vaultFilePath and
' _currentVault carry that state between calls. EnsureReadyForActiveProfile either reuses this
' state or reloads when the profile path has changed.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs

Partial Public Class UrlView
    Inherits UserControl

    ''' <summary>
    ''' Stamped into the ItemType of every payload built by ConvertToPayload.
    ''' </summary>
    Private Const UrlVaultItemType As String = "Url"
    Private Const MaxBackupFiles As Integer = 20

    ''' <summary>
    ''' Working copy of the vault items; it is filled only by LoadEntriesFromCurrentVault and shown
    ''' through _entriesView.
    ''' </summary>
    Private ReadOnly _entries As New ObservableCollection(Of UrlEntry)()
    ''' <summary>
    ''' Deletion markers cloned from the vault, so that this list and _currentVault.Tombstones never
    ''' hold the same instances.
    ''' </summary>
    Private ReadOnly _tombstones As New List(Of Models.VaultItemTombstonePayload)()
    ''' <summary>
    ''' Default view of _entries with FilterUrls attached; it is assigned once in the constructor.
    ''' </summary>
    Private ReadOnly _entriesView As ICollectionView
    Private _currentEntry As UrlEntry

    ''' <summary>
    ''' After LoadEntriesFromCurrentVault its Entries list is empty, so the decrypted items live
    ''' only in _entries.
    ''' </summary>
    Private _currentVault As Models.UrlVaultPayload
    Private _vaultFilePath As String = String.Empty
    Private _vaultId As String = String.Empty
    ''' <summary>
    ''' Compared case-insensitively with the session's profile path to detect a profile switch.
    ''' </summary>
    Private _loadedProfilePath As String = String.Empty
    Private _preferences As New Models.UrlPreferencesPayload()
    ''' <summary>
    ''' Cleared at the start of every load attempt and set only after the vault and its entries are
    ''' in memory.
    ''' </summary>
    Private _isReady As Boolean
    Private _isLoadingEditor As Boolean
    ''' <summary>
    ''' True only while InitializeStructureControls repopulates the combo boxes; its Finally block
    ''' resets it even if clearing throws.
    ''' </summary>
    Private _isLoadingStructureControls As Boolean
    Private _hasUnsavedEditorChanges As Boolean
    Private _isSavingVault As Boolean
    Private _isResolvingPendingChanges As Boolean
    Private _isRestoringEntrySelection As Boolean
    Private _isSyncRunning As Boolean
    Private _pendingSyncAfterSave As Boolean
    ''' <summary>
    ''' When True, LoadVaultFromActiveProfile skips BeginInitialOnlineSync.
    ''' </summary>
    Private _suppressInitialOnlineSync As Boolean
    Private _hasUnsyncedOnlineChanges As Boolean
    Private _syncOnCloseAttempted As Boolean
    Private _persistedAreaFilterId As String = String.Empty
    Private _ownerWindow As Window
    Private _lastHelpButton As Button
    Private _lastKnownSyncProfilePath As String = String.Empty
    Private _lastKnownSyncVaultFilePath As String = String.Empty
    Private _lastKnownSyncOnlineFileName As String = String.Empty

    Public ReadOnly Property IsReady As Boolean
        Get
            Return _isReady
        End Get
    End Property

#Region "Kontexthilfe"

    ''' <summary>
    ''' Remembers the button so UrlHelpSlider_Closed can give it focus back. A sender that is not a
    ''' Button becomes Nothing, and then focus is not restored.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        UrlHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub SearchFilterHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Url/SucheUndFilter.json")
    End Sub

    Private Sub StructureHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Url/BereicheUndKategorien.json")
    End Sub

    Private Sub EditorHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Url/UrlEintragBearbeiten.json")
    End Sub

    Private Sub PrivateBrowserHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Url/PrivaterBrowser.json")
    End Sub

    Private Sub VaultHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Url/TresorSynchronisierungUndHistorie.json")
    End Sub

    Private Sub UrlHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handlers are registered and the view is bound before any load, so an empty list is already
    ''' consistent. Without a session the control is disabled and no vault is read;
    ''' EnsureReadyForActiveProfile later re-enables it and loads.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()

        AddHandler Loaded, AddressOf UrlView_Loaded
        AddHandler Unloaded, AddressOf UrlView_Unloaded

        AddHandler SessionManager.SessionEnding, AddressOf SessionManager_SessionEnding

        InitializeStructureControls()

        ' The list binds to the view rather than to the raw collection, so FilterUrls applies to
        ' what is displayed.
        _entriesView = CollectionViewSource.GetDefaultView(_entries)
        _entriesView.Filter = AddressOf FilterUrls
        lstUrls.ItemsSource = _entriesView

        ClearEditor()
        UpdateListStatus()

        If Not SessionManager.IsLoggedIn Then
            txtUrlFilePath.Text = "Kein aktives Profil."
            SetStatus("URL-Speicher gesperrt: Bitte zuerst mit einem Profil anmelden.")
            Me.IsEnabled = False
            Return
        End If

        LoadVaultFromActiveProfile()
    End Sub

    ''' <summary>
    ''' Leaves the area filter with one "Alle" option that has an empty id, and selects it.
    ''' </summary>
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
    ''' Returns False without a session. If the same profile is already loaded, only the preferences
    ''' are refreshed and the result is True even when that refresh fails. Otherwise the control is
    ''' re-enabled and the full load's result is returned.
    ''' </summary>
    Public Function EnsureReadyForActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim profilePath = SessionManager.CurrentProfilePath

        ' The paths are compared ignoring case, so "Main.prof" against "main.prof" counts as the
        ' same profile and causes no unload.
        If _isReady AndAlso Not String.Equals(_loadedProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
            UnloadVaultFromMemory()
        End If

        ' Checked again after the possible unload, so a switched profile falls through to a full
        ' load only if UnloadVaultFromMemory cleared _isReady.
        If _isReady Then
            RefreshPreferencesFromActiveProfile()
            Return True
        End If

        Me.IsEnabled = True
        Return LoadVaultFromActiveProfile()
    End Function

    ''' <summary>
    ''' Reloads only the preferences from the profile file and leaves the vault and entries alone.
    ''' Any exception yields False, and the root-secret copy goes to SecureZeroSafe on every path,
    ''' early returns included.
    ''' </summary>
    Public Function RefreshPreferencesFromActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As Models.ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                Return False
            End If

            If Not Services.ProfileFileService.LoadPayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                payload,
                failureReason) Then
                Return False
            End If

            ' A null payload passes Nothing, which ApplyPreferences turns into default
            ' preferences.
            ApplyPreferences(If(payload Is Nothing, Nothing, payload.UrlPreferences))

            Return True
        Catch
            Return False
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Copies each field into a new object, so _preferences never shares an instance with the
    ''' caller's payload. Only DeleteUndoSeconds is range-checked.
    ''' </summary>
    Private Sub ApplyPreferences(settings As Models.UrlPreferencesPayload)
        Dim source = If(settings, New Models.UrlPreferencesPayload())
        _preferences = New Models.UrlPreferencesPayload() With {
            .DeleteUndoEnabled = source.DeleteUndoEnabled,
            .DeleteUndoSeconds = ClampInteger(source.DeleteUndoSeconds, 5, 30, 10),
            .UnloadVaultOnLeave = source.UnloadVaultOnLeave,
            .UnloadVaultOnLogout = source.UnloadVaultOnLogout,
            .UnloadVaultOnProfileChange = source.UnloadVaultOnProfileChange,
            .SyncOnOpen = source.SyncOnOpen,
            .SyncOnClose = source.SyncOnClose,
            .SyncAfterSave = source.SyncAfterSave,
            .UseOnlineStorage = source.UseOnlineStorage,
            .UseBackupStorage = source.UseBackupStorage
        }
    End Sub

    ''' <summary>
    ''' Out-of-range values take the fallback instead of the nearest bound. With 5..30 and fallback
    ''' 10: 3 gives 10, 30 gives 30, and 45 gives 10.
    ''' </summary>
    Private Shared Function ClampInteger(
        value As Integer,
        minimum As Integer,
        maximum As Integer,
        fallback As Integer) As Integer
        If value < minimum OrElse value > maximum Then
            Return fallback
        End If

        Return value
    End Function

    ''' <summary>
    ''' Steps in order: read the profile, normalize the URL settings and apply preferences, then
    ''' resolve the vault path. Next the vault is opened or created, the profile is saved if
    ''' changed, and the structure and entries are loaded. The root secret and vault password copies
    ''' are handed to SecureZeroSafe in Finally.
    ''' </summary>
    Private Function LoadVaultFromActiveProfile() As Boolean
        _isReady = False

        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            SetStatus("URL-Speicher gesperrt: Keine aktive Anmeldung.")
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim vaultPasswordBytes As Byte() = Nothing
        Dim payload As Models.ProfilePayload = Nothing
        Dim vault As Models.UrlVaultPayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("URL-Speicher konnte nicht geladen werden: Profil-Schlüssel ist nicht verfügbar.")
                Return False
            End If

            If Not Services.ProfileFileService.LoadPayloadWithRootSecret(
                SessionManager.CurrentProfilePath,
                rootSecret,
                payload,
                failureReason) Then
                SetStatus($"Profileinstellungen konnten nicht geladen werden: {failureReason}")
                Return False
            End If

            If payload Is Nothing Then
                SetStatus("Profileinstellungen konnten nicht geladen werden.")
                Return False
            End If

            ' EnsureUrlConfiguration may change the payload in place; the flag collects every
            ' change so the profile is saved at most once, near the end.
            Dim payloadChanged = EnsureUrlConfiguration(payload)
            ApplyPreferences(payload.UrlPreferences)

            _loadedProfilePath = SessionManager.CurrentProfilePath
            ' Provisional value; it is replaced below by the id of the vault that is actually
            ' opened.
            _vaultId = If(payload.Urls.VaultId, String.Empty).Trim()

            Dim profileStoragePath = String.Empty
            If payload.Storage IsNot Nothing Then
                profileStoragePath = If(payload.Storage.LocalStoragePath, String.Empty).Trim()
            End If
            Dim vaultFileName = GetConfiguredVaultFileName(payload.Urls)
            ' Empty when either the storage path or the file name is missing, and that stops the
            ' load below.
            _vaultFilePath = ResolveVaultFilePath(profileStoragePath, vaultFileName)
            UpdateVaultStorageDisplay()

            If String.IsNullOrWhiteSpace(_vaultFilePath) Then
                SetStatus("In den Einstellungen ist kein lokaler Speicherpfad für den URL-Speicher festgelegt.")
                Return False
            End If

            vaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()

            If vaultPasswordBytes Is Nothing OrElse vaultPasswordBytes.Length = 0 Then
                ShowVaultOpenErrorDialog("Das Profil-Standardpasswort ist in der aktiven Sitzung nicht verfügbar.")
                Return False
            End If

            ' A vault that exists but fails to load disables the whole control, unlike the other
            ' failures. A missing file leads to a new vault using the profile's id, or a new GUID
            ' in "D" format (36 hyphenated hex characters).
            If File.Exists(_vaultFilePath) Then
                If Not Services.UrlVaultFileService.LoadVaultWithPassword(
                    _vaultFilePath,
                    vaultPasswordBytes,
                    vault,
                    failureReason) Then
                    ShowVaultOpenErrorDialog(failureReason)
                    Me.IsEnabled = False
                    Return False
                End If
            Else
                If String.IsNullOrWhiteSpace(_vaultId) Then
                    _vaultId = Guid.NewGuid().ToString("D")
                End If

                If Not Services.UrlVaultFileService.CreateNewVaultFile(
                    _vaultFilePath,
                    _vaultId,
                    vaultPasswordBytes,
                    vault,
                    failureReason) Then
                    SetStatus($"URL-Tresor konnte nicht erstellt werden: {failureReason}")
                    Return False
                End If

                ' The new vault's id is recorded in the profile and marked for saving.
                payload.Urls.VaultId = vault.VaultId
                payloadChanged = True
            End If

            _currentVault = vault
            ' The id stored in the vault wins; a case-insensitive mismatch with the profile is
            ' written back to the profile.
            _vaultId = If(_currentVault?.VaultId, String.Empty).Trim()

            If Not String.Equals(payload.Urls.VaultId, _vaultId, StringComparison.OrdinalIgnoreCase) Then
                payload.Urls.VaultId = _vaultId
                payloadChanged = True
            End If

            ' A failed profile save does not abort the load. The vault is still used, and the
            ' save-failure status is kept instead of being replaced by the entry count.
            Dim profileSaveFailed = False
            If payloadChanged Then
                failureReason = Nothing
                If Not Services.ProfileFileService.SavePayloadWithRootSecret(
                    SessionManager.CurrentProfilePath,
                    rootSecret,
                    payload,
                    failureReason) Then
                    SetStatus($"URL-Tresor wurde geöffnet, aber die Profilzuordnung konnte nicht gespeichert werden: {failureReason}")
                    profileSaveFailed = True
                End If
            End If

            ' The structure comes first because ConvertFromPayload resolves the area and category
            ' ids through FindAreaById and FindCategoryById.
            InitializeStructureFromCurrentVault()
            LoadEntriesFromCurrentVault()
            UpdateVaultStorageDisplay()
            _isReady = True
            SetEditorDirty(False)

            If Not profileSaveFailed Then
                If _entries.Count = 0 Then
                    SetStatus("URL-Speicher bereit. Der URL-Tresor enthält keine Einträge.")
                Else
                    SetStatus($"{_entries.Count.ToString(CultureInfo.InvariantCulture)} URL-Einträge geladen.")
                End If
            End If

            ' The online sync starts only after _isReady is True and the entries are loaded.
            If Not _suppressInitialOnlineSync Then
                BeginInitialOnlineSync(payload)
            End If

            Return True
        Catch ex As Exception
            SetStatus($"URL-Speicher konnte nicht geladen werden: {ex.Message}")
            Return False
        Finally
            SecureZeroSafe(vaultPasswordBytes)
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Derives the URL vault file names, preferring the password manager's names over the existing
    ''' URL names. For example, PasswordManager.LocalFileName "Konto.hpm" with an empty
    ''' OnlineFileName makes both sources "Konto.hpm", so both URL names become "Konto.huv". Returns
    ''' True if any field was created or changed.
    ''' </summary>
    Private Function EnsureUrlConfiguration(payload As Models.ProfilePayload) As Boolean
        Dim changed = False

        If payload.Urls Is Nothing Then
            payload.Urls = New Models.UrlSettingsPayload()
            changed = True
        End If

        If payload.UrlPreferences Is Nothing Then
            payload.UrlPreferences = New Models.UrlPreferencesPayload()
            changed = True
        End If

        Dim localSource = String.Empty
        Dim onlineSource = String.Empty

        If payload.PasswordManager IsNot Nothing Then
            localSource = If(payload.PasswordManager.LocalFileName, String.Empty)
            onlineSource = If(payload.PasswordManager.OnlineFileName, String.Empty)
            If String.IsNullOrWhiteSpace(onlineSource) Then onlineSource = localSource
        End If

        ' Without password manager names, the existing URL local name is reused, and the online
        ' name falls back to the local one.
        If String.IsNullOrWhiteSpace(localSource) Then localSource = payload.Urls.LocalFileName

        If String.IsNullOrWhiteSpace(onlineSource) Then
            onlineSource = If(String.IsNullOrWhiteSpace(payload.Urls.OnlineFileName), localSource, payload.Urls.OnlineFileName)
        End If

        Dim urlFileName = DeriveUrlFileName(localSource, payload.ProfileName)
        Dim urlOnlineFileName = DeriveUrlFileName(onlineSource, payload.ProfileName)

        If Not String.Equals(payload.Urls.LocalFileName, urlFileName, StringComparison.Ordinal) Then
            payload.Urls.LocalFileName = urlFileName
            changed = True
        End If

        If Not String.Equals(payload.Urls.OnlineFileName, urlOnlineFileName, StringComparison.Ordinal) Then
            payload.Urls.OnlineFileName = urlOnlineFileName
            changed = True
        End If

        Return changed
    End Function

    ''' <summary>
    ''' "dir\Vault.old.dat" becomes "Vault.old", then "Vault.old.huv". A blank source uses the
    ''' profile name with its extension stripped, and if that is blank too the result is
    ''' "UrlVault.huv".
    ''' </summary>
    Private Shared Function DeriveUrlFileName(sourceFileName As String, profileName As String) As String
        Dim baseName = Path.GetFileNameWithoutExtension(Path.GetFileName(If(sourceFileName, String.Empty).Trim()))
        If String.IsNullOrWhiteSpace(baseName) Then baseName = Path.GetFileNameWithoutExtension(If(profileName, String.Empty).Trim())
        If String.IsNullOrWhiteSpace(baseName) Then baseName = "UrlVault"
        Return baseName & ".huv"
    End Function

    ''' <summary>
    ''' Prefers LocalFileName and falls back to the file-name part of LocalFilePath; both results
    ''' are forced to the .huv extension.
    ''' </summary>
    Private Shared Function GetConfiguredVaultFileName(settings As Models.UrlSettingsPayload) As String
        If settings Is Nothing Then Return String.Empty

        Dim normalizedFileName = NormalizeVaultFileName(settings.LocalFileName)
        If Not String.IsNullOrWhiteSpace(normalizedFileName) Then Return normalizedFileName
        If Not String.IsNullOrWhiteSpace(settings.LocalFilePath) Then Return NormalizeVaultFileName(Path.GetFileName(settings.LocalFilePath))

        Return String.Empty
    End Function

    ''' <summary>
    ''' A blank online name falls back to the configured local vault name.
    ''' </summary>
    Private Shared Function GetConfiguredOnlineVaultFileName(settings As Models.UrlSettingsPayload) As String
        If settings Is Nothing Then Return String.Empty

        Dim normalizedFileName = NormalizeVaultFileName(settings.OnlineFileName)
        Return If(String.IsNullOrWhiteSpace(normalizedFileName), GetConfiguredVaultFileName(settings), normalizedFileName)
    End Function

    ''' <summary>
    ''' Strips directories and replaces any extension with .huv, so "a/b/c.txt" gives "c.huv". A
    ''' name such as ".huv" has an empty base name and yields an empty string.
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String
        Dim fileName = Path.GetFileName(If(value, String.Empty).Trim())
        If String.IsNullOrWhiteSpace(fileName) Then Return String.Empty

        Dim baseName = Path.GetFileNameWithoutExtension(fileName)
        If String.IsNullOrWhiteSpace(baseName) Then Return String.Empty

        Return baseName & ".huv"
    End Function

    ''' <summary>
    ''' The file name is normalized again here. A blank part yields an empty path, which the loader
    ''' treats as not configured.
    ''' </summary>
    Private Shared Function ResolveVaultFilePath(localStoragePath As String, vaultFileName As String) As String
        If String.IsNullOrWhiteSpace(localStoragePath) OrElse String.IsNullOrWhiteSpace(vaultFileName) Then
            Return String.Empty
        End If

        Return Path.Combine(localStoragePath.Trim(), NormalizeVaultFileName(vaultFileName))
    End Function

    ''' <summary>
    ''' A missing failure reason is shown as "Unbekannter Fehler.".
    ''' </summary>
    Private Sub ShowVaultOpenErrorDialog(failureReason As String)
        HeimdallDialogService.ShowError(
            "URL-Tresor konnte nicht geöffnet werden",
            "Die sichere URL-Datei konnte nicht entschlüsselt oder geprüft werden." & Environment.NewLine & Environment.NewLine &
            If(failureReason, "Unbekannter Fehler."),
            Nothing)
    End Sub

    ''' <summary>
    ''' Sensitive entry data is cleared before the old entries are dropped. The Finally block clears
    ''' the vault's sensitive data and empties its Entries list even if a conversion throws, leaving
    ''' the decrypted items only in _entries. The vault's tombstones are then rebuilt as fresh
    ''' clones of the working list.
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
            For Each tombstone In _currentVault.Tombstones
                Dim clone = CloneTombstone(tombstone)
                If clone IsNot Nothing Then _tombstones.Add(clone)
            Next
        End If

        If _currentVault.Entries IsNot Nothing Then
            Try
                For Each item In _currentVault.Entries
                    ' Null items in the vault are skipped instead of failing the load.
                    If item Is Nothing Then Continue For
                    _entries.Add(ConvertFromPayload(item))
                Next
            Finally
                Services.UrlVaultFileService.ClearSensitiveData(_currentVault)
                _currentVault.Entries = New List(Of Models.UrlItemPayload)
                _currentVault.Tombstones = _tombstones.Select(Function(t) CloneTombstone(t)).ToList()
            End Try
        End If
        RefreshEntryView()
        ClearEditor()
        UpdateListStatus()
    End Sub

    ''' <summary>
    ''' An invalid or missing id gets a new GUID, so such an item gets a different id on every load.
    ''' A created time of MinValue becomes the current UTC time, and an updated time of MinValue
    ''' copies the created time. When no area is found, the scope falls back to the snapshot name or
    ''' "Nicht zugeordnet". IsAreaMissing is set only when a non-empty area id finds nothing.
    ''' </summary>
    Private Function ConvertFromPayload(item As Models.UrlItemPayload) As UrlEntry
        Dim entryId As Guid
        If Not Guid.TryParse(item.Id, entryId) Then
            entryId = Guid.NewGuid()
        End If

        Dim createdAtUtc = If(item.CreatedAtUtc = DateTime.MinValue, DateTime.UtcNow, item.CreatedAtUtc)
        Dim updatedAtUtc = If(item.UpdatedAtUtc = DateTime.MinValue, createdAtUtc, item.UpdatedAtUtc)
        Dim area = FindAreaById(item.AreaId)
        Dim category = FindCategoryById(item.CategoryId)

        ' A category that belongs to another area is ignored. For example, a category with AreaId
        ' "x" on an item with AreaId "y" is dropped, its name comes from the snapshot, and
        ' IsCategoryMissing becomes True.
        If category IsNot Nothing AndAlso Not String.Equals(category.AreaId, item.AreaId, StringComparison.OrdinalIgnoreCase) Then
            category = Nothing
        End If

        Dim entry = New UrlEntry() With {
            .Id = entryId,
            .AreaId = If(item.AreaId, String.Empty),
            .Scope = If(area IsNot Nothing, area.Name, If(String.IsNullOrWhiteSpace(item.AreaNameSnapshot), "Nicht zugeordnet", item.AreaNameSnapshot)),
            .IsAreaMissing = area Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.AreaId),
            .CategoryId = If(item.CategoryId, String.Empty),
            .Category = If(category Is Nothing, If(item.CategoryNameSnapshot, String.Empty), category.Name),
            .IsCategoryMissing = category Is Nothing AndAlso Not String.IsNullOrWhiteSpace(item.CategoryId),
            .Title = If(item.Title, String.Empty),
            .Url = If(item.Url, String.Empty),
            .CreatedAtUtc = createdAtUtc,
            .UpdatedAtUtc = updatedAtUtc
        }
        entry.SetNoteBytes(item.NoteUtf8)
        Return entry
    End Function

    ''' <summary>
    ''' The current display names are written as snapshots, so a missing area reloads with its last
    ''' known name. A "Nicht zugeordnet" scope is stored as the snapshot as well. The note bytes
    ''' come from GetNoteBytesCopy.
    ''' </summary>
    Private Shared Function ConvertToPayload(entry As UrlEntry) As Models.UrlItemPayload
        Return New Models.UrlItemPayload() With {
            .Id = entry.Id.ToString("D"),
            .ItemType = UrlVaultItemType,
            .AreaId = If(entry.AreaId, String.Empty),
            .AreaNameSnapshot = If(entry.Scope, String.Empty),
            .CategoryId = If(entry.CategoryId, String.Empty),
            .CategoryNameSnapshot = If(entry.Category, String.Empty),
            .Title = If(entry.Title, String.Empty),
            .Url = If(entry.Url, String.Empty),
            .NoteUtf8 = entry.GetNoteBytesCopy(),
            .CreatedAtUtc = entry.CreatedAtUtc,
            .UpdatedAtUtc = entry.UpdatedAtUtc
        }
    End Function

End Class
