' A WPF user control that shows and edits password entries kept in an encrypted vault file tied to
' the logged-in profile, with search and area filtering, context help and a password generator
' hook. The constructor wires the load, unload and session-ending handlers, binds the list to a
' filtered, title-sorted view over _entries, and loads the vault only when a session is logged in.
' Loading reads the profile with a copy of the root secret, copies its preferences with
' range-checked timings, resolves the vault path, opens or creates the vault with the profile's
' default file password, fills structure and entries, then marks the control ready and may start
' the online check. Secret byte arrays obtained from the session in LoadVaultFromActiveProfile and
' RefreshPreferencesFromActiveProfile are zeroed in Finally blocks. Boolean flags such as
' _isReady, _isSavingVault and _isResolvingPendingChanges gate handlers while loading, saving or
' resolving.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerView
    Inherits UserControl

    ''' <summary>
    ''' Backing store for the list; the ListBox is bound to _entriesView, so filtering and sorting
    ''' never reorder or remove items here.
    ''' </summary>
    Private ReadOnly _entries As New ObservableCollection(Of PasswordManagerEntry)()
    Private ReadOnly _tombstones As New List(Of VaultItemTombstonePayload)()
    ''' <summary>
    ''' Assigned once in the constructor from the default view of _entries and given the filter and
    ''' the Title sort there.
    ''' </summary>
    Private ReadOnly _entriesView As ICollectionView

    Private _currentEntry As PasswordManagerEntry
    Private _isLoadingEditor As Boolean
    Private _passwordHidden As Boolean
    ''' <summary>
    ''' Plain secret bytes start as empty arrays rather than Nothing.
    ''' </summary>
    Private _passwordPlainBytes As Byte() = Array.Empty(Of Byte)()
    Private _preferences As New PasswordManagerPreferencesPayload()
    Private _loadedProfilePath As String = String.Empty
    Private _pinPlainBytes As Byte() = Array.Empty(Of Byte)()
    Private _totpPlainBytes As Byte() = Array.Empty(Of Byte)()
    Private _recoveryPlainBytes As Byte() = Array.Empty(Of Byte)()
    ''' <summary>
    ''' PIN, TOTP and recovery fields start hidden, while _passwordHidden starts False until a
    ''' handler sets it.
    ''' </summary>
    Private _pinHidden As Boolean = True
    Private _totpHidden As Boolean = True
    Private _recoveryHidden As Boolean = True

    Private Const PasswordVaultItemType As String = "PasswordManager"
    Private _currentVault As PasswordVaultPayload
    Private _vaultFilePath As String = String.Empty
    Private _vaultId As String = String.Empty
    ''' <summary>
    ''' Cleared at the start of LoadVaultFromActiveProfile and set True only at the end of a
    ''' successful load; EnsureReadyForActiveProfile and the generator handler test it.
    ''' </summary>
    Private _isReady As Boolean

    Private _lastHelpButton As Button

    ''' <summary>
    ''' True only while InitializeStructureControls rebuilds the combo boxes.
    ''' </summary>
    Private _isLoadingStructureControls As Boolean

    Private _persistedAreaFilterId As String = String.Empty
    Private _hasUnsavedEditorChanges As Boolean
    Private _isSavingVault As Boolean
    Private _isRestoringEntrySelection As Boolean
    Private _isResolvingPendingChanges As Boolean
    Private _ownerWindow As Window
    Private _lastVaultSaveLocal As DateTime?
    Private _isInitialOnlinePrepareRunning As Boolean
    Private _pendingOnlineSyncAfterSave As Boolean
    ''' <summary>
    ''' When True, LoadVaultFromActiveProfile skips BeginInitialOnlinePrepareFromProfile.
    ''' </summary>
    Private _suppressInitialOnlinePrepare As Boolean
    Private _hasUnsyncedOnlineChanges As Boolean
    Private _syncOnCloseAttempted As Boolean
    ''' <summary>
    ''' These three are set through RememberSyncTarget with the profile path, local vault path and
    ''' online file name of the last started online check.
    ''' </summary>
    Private _lastKnownSyncProfilePath As String = String.Empty
    Private _lastKnownSyncVaultFilePath As String = String.Empty
    Private _lastKnownSyncOnlineFileName As String = String.Empty

    Public ReadOnly Property IsReady As Boolean
        Get
            Return _isReady
        End Get
    End Property

    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        ' TryCast yields Nothing for a sender that is not a Button, and then the closed handler
        ' restores no focus.
        _lastHelpButton = TryCast(sender, Button)

        PasswordManagerHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub SearchFilterHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordManager/SucheUndFilter.json")
    End Sub

    Private Sub StructureHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordManager/BereicheUndKategorien.json")
    End Sub

    Private Sub PasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordManager/PasswortUndSensibleDaten.json")
    End Sub

    Private Sub TwoFactorHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(
            sender,
            "PasswordManager/ZweiFaktorUndWiederherstellung.json")
    End Sub

    Private Sub VaultHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordManager/TresorSynchronisierungUndHistorie.json")
    End Sub

    Private Sub PasswordManagerHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    Private Sub PasswordGenerator_PasswordSelected(
        sender As Object,
        e As PasswordSelectedEventArgs)
        ' Generator output is dropped unless a session is logged in, the vault is ready, and no
        ' save or pending-change resolution is running.
        If Not SessionManager.IsLoggedIn OrElse Not _isReady OrElse _isSavingVault OrElse _isResolvingPendingChanges Then
            Return
        End If

        SetCurrentPasswordPlainText(e.Password)

        ' The hidden state is forced and the plain text box cleared before ApplyPasswordVisibility
        ' runs, so the new value sits only in the byte buffer.
        _passwordHidden = True
        txtPassword.Clear()
        ApplyPasswordVisibility()

        UpdatePasswordStrength(GetCurrentPasswordPlainText())
        ' The generated password lives only in memory until the entry is saved, as the status text
        ' tells the user.
        MarkEditorDirty()
        SetStatus("Generiertes Passwort übernommen. Eintrag noch speichern.")
    End Sub

    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        If Not IsLoaded OrElse Not SessionManager.IsLoggedIn Then
            Return
        End If

        ' Focus goes to whichever password box matches the current visibility state.
        If _passwordHidden Then
            pwdPassword.Focus()
        Else
            txtPassword.Focus()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Tooltips, structure controls and change tracking all run after InitializeComponent,
        ' which creates the named controls they use.
        ConfigureToolTips()
        UpdateFooterVersion()

        AddHandler Loaded, AddressOf PasswordManagerView_Loaded
        AddHandler Unloaded, AddressOf PasswordManagerView_Unloaded
        AddHandler SessionManager.SessionEnding, AddressOf SessionManager_SessionEnding

        InitializeStructureControls()
        InitializeEditorChangeTracking()

        ' The filter and sort are set on the default view before it becomes the ItemsSource, so
        ' the first display is already filtered and sorted.
        _entriesView = CollectionViewSource.GetDefaultView(_entries)
        _entriesView.Filter = AddressOf FilterPasswordEntries
        _entriesView.SortDescriptions.Add(New SortDescription("Title", ListSortDirection.Ascending))
        lstPasswordEntries.ItemsSource = _entriesView

        ClearEditor()
        UpdateListStatus()

        ' Without a login the control is disabled and no vault is read;
        ' EnsureReadyForActiveProfile later re-enables it and loads.
        If Not SessionManager.IsLoggedIn Then
            UpdateVaultIdDisplay()
            SetStatus("Passwortmanager gesperrt: Bitte zuerst mit einem Profil anmelden.")
            IsEnabled = False
            Return
        End If

        LoadVaultFromActiveProfile()
    End Sub

    Private Sub InitializeStructureControls()
        _isLoadingStructureControls = True

        Try
            If cmbScope IsNot Nothing Then
                cmbScope.Items.Clear()
                cmbScope.Text = String.Empty
            End If

            If cmbCategory IsNot Nothing Then
                cmbCategory.Items.Clear()
                cmbCategory.Text = String.Empty
            End If

            If cmbAreaFilter IsNot Nothing Then
                cmbAreaFilter.Items.Clear()
                ' The area filter always starts with one option, "Alle", whose id is the empty
                ' string, selected at index 0.
                cmbAreaFilter.Items.Add(New UrlAreaFilterOption(String.Empty, "Alle"))
                cmbAreaFilter.SelectedIndex = 0
            End If
        Finally
            ' The Finally block resets the flag even if clearing the items throws.
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the vault for the current profile is loaded; a differently named profile
    ''' path unloads the old vault first, while a path differing only in case, such as
    ''' C:\P\a.profile against c:\p\A.profile, counts as the same and only refreshes preferences.
    ''' </summary>
    Public Function EnsureReadyForActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim currentProfilePath As String = SessionManager.CurrentProfilePath

        If _isReady AndAlso Not String.Equals(_loadedProfilePath, currentProfilePath, StringComparison.OrdinalIgnoreCase) Then
            UnloadVaultFromMemory()
        End If

        If _isReady Then
            RefreshPreferencesFromActiveProfile()
            Return True
        End If

        ' The control is re-enabled before loading; a vault file that cannot be opened sets
        ' IsEnabled back to False inside the load.
        IsEnabled = True
        Return LoadVaultFromActiveProfile()
    End Function

    ''' <summary>
    ''' Rereads only the preferences from the profile file; any failure or exception returns False
    ''' and leaves _preferences as it was.
    ''' </summary>
    Public Function RefreshPreferencesFromActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, profilePayload, errorMessage) Then
                Return False
            End If

            ' A payload with no preferences object yields defaults through ApplyPreferences.
            ApplyPreferences(If(profilePayload Is Nothing, Nothing, profilePayload.PasswordManagerPreferences))
            Return True
        Catch ex As Exception
            Return False
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new preferences object field by field from the given one, or from defaults when
    ''' Nothing is passed.
    ''' </summary>
    Private Sub ApplyPreferences(settings As PasswordManagerPreferencesPayload)
        Dim source As PasswordManagerPreferencesPayload = If(settings, New PasswordManagerPreferencesPayload())

        _preferences = New PasswordManagerPreferencesPayload() With {
            .DeleteUndoEnabled = source.DeleteUndoEnabled,
            .DeleteUndoSeconds = ClampInteger(source.DeleteUndoSeconds, 5, 30, 10),
            .ClipboardEraseEnabled = source.ClipboardEraseEnabled,
            .ClipboardEraseSeconds = ClampInteger(source.ClipboardEraseSeconds, 10, 120, 30),
            .UnloadVaultOnLeave = source.UnloadVaultOnLeave,
            .HideSensitiveFieldsOnEntryChange = source.HideSensitiveFieldsOnEntryChange,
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
    ''' Despite its name this does not clamp: bounds are inclusive, so 5 with minimum 5 stays 5, but
    ''' 4 returns the fallback rather than the minimum.
    ''' </summary>
    Private Shared Function ClampInteger(value As Integer, minimum As Integer, maximum As Integer, fallback As Integer) As Integer
        If value < minimum OrElse value > maximum Then
            Return fallback
        End If

        Return value
    End Function

    Private Function LoadVaultFromActiveProfile() As Boolean
        ' Cleared first so every early return below leaves the control not ready.
        _isReady = False

        If Not SessionManager.IsLoggedIn Then
            SetStatus("Passwortmanager gesperrt: Keine aktive Anmeldung.")
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim filePassword As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing
        Dim vault As PasswordVaultPayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("Passwortmanager konnte nicht geladen werden: Profil-Schlüssel ist nicht verfügbar.")
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, profilePayload, errorMessage) Then
                SetStatus("Profileinstellungen konnten nicht geladen werden: " & errorMessage)
                Return False
            End If

            If profilePayload Is Nothing Then
                SetStatus("Profileinstellungen konnten nicht geladen werden.")
                Return False
            End If

            If profilePayload.PasswordManager Is Nothing Then
                ' A missing settings section is replaced by an empty one so the VaultId and
                ' file-name reads below do not meet Nothing.
                profilePayload.PasswordManager = New PasswordManagerSettingsPayload()
            End If

            ApplyPreferences(profilePayload.PasswordManagerPreferences)

            _loadedProfilePath = SessionManager.CurrentProfilePath
            ' The profile's VaultId is used only when a new vault file must be created; after
            ' loading it is replaced by the vault's own id.
            _vaultId = If(profilePayload.PasswordManager.VaultId, String.Empty).Trim()

            Dim localStoragePath As String = String.Empty
            If profilePayload.Storage IsNot Nothing Then
                localStoragePath = If(profilePayload.Storage.LocalStoragePath, String.Empty).Trim()
            End If

            Dim vaultFileName As String = GetConfiguredVaultFileName(profilePayload.PasswordManager)
            _vaultFilePath = ResolveVaultFilePath(localStoragePath, vaultFileName)

            If String.IsNullOrWhiteSpace(_vaultFilePath) Then
                SetStatus("In den Einstellungen ist noch kein Passwortmanager-Dateiname festgelegt.")
                Return False
            End If

            filePassword = SessionManager.GetDefaultFilePasswordBytes()
            If filePassword Is Nothing OrElse filePassword.Length = 0 Then
                ShowVaultOpenErrorDialog("Das Profil-Standardpasswort ist in der aktiven Sitzung nicht verfügbar.")
                SetStatus("Passwortmanager konnte nicht geöffnet werden: Profil-Standardpasswort ist nicht verfügbar.")
                Return False
            End If

            If File.Exists(_vaultFilePath) Then
                ' An existing file that fails to decrypt or parse shows a dialog and disables the
                ' whole control, unlike the other failures here.
                If Not PasswordVaultFileService.LoadVaultWithPassword(_vaultFilePath, filePassword, vault, errorMessage) Then
                    ShowVaultOpenErrorDialog(errorMessage)
                    SetStatus("Passwortmanager konnte nicht geöffnet werden: Tresordatei konnte nicht geöffnet werden.")
                    IsEnabled = False
                    Return False
                End If
            Else
                If String.IsNullOrWhiteSpace(_vaultId) Then
                    ' A new vault gets a fresh GUID in the hyphenated "D" format when the profile
                    ' holds no id.
                    _vaultId = Guid.NewGuid().ToString("D")
                End If

                If Not PasswordVaultFileService.CreateNewVaultFile(_vaultFilePath, _vaultId, filePassword, vault, errorMessage) Then
                    SetStatus("Tresordatei konnte nicht erstellt werden: " & errorMessage)
                    Return False
                End If
            End If

            _currentVault = vault
            _vaultId = If(_currentVault?.VaultId, String.Empty).Trim()
            UpdateVaultIdDisplay()
            _lastVaultSaveLocal = GetVaultLastWriteTimeLocal()

            ' Structure is built before entries are loaded, following the order these two calls
            ' keep.
            InitializeStructureFromCurrentVault()
            LoadEntriesFromCurrentVault()

            If _entries.Count = 0 Then
                SetStatus("Passwortmanager bereit. Der Passworttresor enthält keine Einträge.")
            Else
                SetStatus(_entries.Count.ToString() & " Einträge aus dem Passworttresor geladen.")
            End If

            ' Ready is set only after entries are loaded, and the editor is marked clean so the
            ' fresh state is not treated as unsaved.
            _isReady = True
            SetEditorDirty(False)

            If Not _suppressInitialOnlinePrepare Then
                BeginInitialOnlinePrepareFromProfile(profilePayload)
            End If

            Return True
        Catch ex As Exception
            ' Exceptions end up as status text; IsEnabled is left unchanged on this path.
            SetStatus("Passwortmanager konnte nicht geladen werden: " & ex.Message)
            Return False
        Finally
            ' Both secret copies are zeroed on every exit, including the early returns above.
            SecureZeroSafe(filePassword)
            SecureZeroSafe(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order; missing profile sections, a missing vault file or an already running
    ''' check return silently, while the other skips report a status.
    ''' </summary>
    Private Sub BeginInitialOnlinePrepareFromProfile(profilePayload As ProfilePayload)
        Dim skipReason As String = Nothing

        If Not ShouldPrepareOnlineVaultOnStart(skipReason) Then
            If Not String.IsNullOrWhiteSpace(skipReason) Then
                SetStatus(skipReason)
            End If
            Return
        End If

        If profilePayload Is Nothing OrElse profilePayload.Storage Is Nothing OrElse profilePayload.PasswordManager Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_vaultFilePath) OrElse Not File.Exists(_vaultFilePath) Then
            Return
        End If

        If _isInitialOnlinePrepareRunning Then
            Return
        End If

        ' The online work uses the settings returned by CloneStorageSettings rather than the
        ' profile payload's own Storage object.
        Dim storageSettings As StorageSettings = CloneStorageSettings(profilePayload.Storage)
        If Not HasOnlineStorageConfigured(storageSettings) Then
            SetStatus("Online-Prüfung nicht ausgeführt: Online-Speicher ist in den allgemeinen Einstellungen nicht vollständig eingerichtet.")
            Return
        End If

        Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(profilePayload.PasswordManager)
        Dim vaultFilePath As String = _vaultFilePath

        If String.IsNullOrWhiteSpace(onlineFileName) Then
            SetStatus("Online-Prüfung nicht ausgeführt: Online-Dateiname des Passworttresors fehlt.")
            Return
        End If

        ' The sync target is recorded before the password check, so it is stored even when the
        ' check is then skipped.
        RememberSyncTarget(SessionManager.CurrentProfilePath, vaultFilePath, onlineFileName)

        Dim filePassword As Byte() = SessionManager.GetDefaultFilePasswordBytes()
        If filePassword Is Nothing OrElse filePassword.Length = 0 Then
            SetStatus("Online-Prüfung nicht ausgeführt: Profil-Standardpasswort ist nicht verfügbar.")
            Return
        End If

        ' The flag is set before starting the async call, so a repeated call returns at the
        ' running check above; UpdateSaveStateVisual reflects it.
        _isInitialOnlinePrepareRunning = True
        UpdateSaveStateVisual()
        SetStatus("Online-Speicher wird geprüft …")

        PrepareInitialOnlineVaultAsync(storageSettings, onlineFileName, vaultFilePath, filePassword)
    End Sub

    ''' <summary>
    ''' The first failing condition decides the reason: with UseOnlineStorage and SyncOnOpen both
    ''' False, the reason is the online-storage-disabled message.
    ''' </summary>
    Private Function ShouldPrepareOnlineVaultOnStart(ByRef skipReason As String) As Boolean
        skipReason = Nothing

        If _preferences Is Nothing Then
            skipReason = "Online-Prüfung nicht ausgeführt: Passwortmanager-Einstellungen konnten nicht geladen werden."
            Return False
        End If

        If Not _preferences.UseOnlineStorage Then
            skipReason = "Online-Prüfung nicht ausgeführt: Online-Speicher ist für den Passwortmanager deaktiviert."
            Return False
        End If

        If Not _preferences.SyncOnOpen Then
            skipReason = "Online-Prüfung beim Start deaktiviert."
            Return False
        End If

        Return True
    End Function

End Class
