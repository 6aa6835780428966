' Manages the URL view's lifecycle: it hooks the host window's Closing event on load, frees vault
' data on unload or at session end, and runs a one-time online sync when the profile changes. It
' also builds the tooltips and the footer version text. The pieces share the view's fields, such
' as _ownerWindow, _preferences, the vault path and ID fields, and the sync flags. On a profile
' change, SessionManager_SessionEnding calls the close sync before UnloadVaultFromMemory, so the
' sync still finds the current vault path. Secret byte buffers are copied from SessionManager and
' zeroed before the sync method returns.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class UrlView
    Inherits UserControl

    ''' <summary>
    ''' Runs at most one close-time sync per view instance. Each guard below returns quietly.
    ''' _syncOnCloseAttempted is set only once every precondition has passed, so an early return
    ''' leaves a later call free to try again. The sync is awaited synchronously, so the caller does
    ''' not continue until the upload or download has finished.
    ''' </summary>
    Public Sub SyncOnlineOnCloseIfRequired(reasonText As String)
        If _syncOnCloseAttempted Then Return
        If _isSyncRunning Then Return
        If Not SessionManager.IsLoggedIn Then Return
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then Return

        Dim rootSecret As Byte() = Nothing
        Dim defaultFilePassword As Byte() = Nothing
        Dim profile As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            ' Gets a copy of the root secret, which the Finally block zeroes, so this method owns
            ' the buffer.
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                Return
            End If

            ' Reads the profile file from disk with the root secret. If loading fails, the method
            ' stops silently and errorMessage is not shown.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, profile, errorMessage) Then
                Return
            End If

            ' Applies the preferences from the freshly loaded profile before ShouldSyncOnClose
            ' decides whether a sync is wanted.
            ApplyPreferences(profile.UrlPreferences)

            Dim unused As String = Nothing
            If Not ShouldSyncOnClose(unused) Then
                Return
            End If

            If profile.Storage Is Nothing OrElse profile.Urls Is Nothing Then
                Return
            End If

            ' Copies the storage settings into a separate StorageSettings object, so the sync
            ' service never works on profile.Storage itself.
            Dim storage As StorageSettings = CloneStorageSettings(profile.Storage)

            If Not HasOnlineStorageConfigured(storage) Then
                Return
            End If

            ' Each of these falls back to the remembered sync target when the live value is empty,
            ' for example after UnloadVaultFromMemory has cleared _vaultFilePath.
            Dim localFilePath As String = GetBestKnownVaultFilePath()
            Dim onlineFileName As String = GetBestKnownOnlineFileName(profile.Urls)

            If String.IsNullOrWhiteSpace(localFilePath) OrElse Not IO.File.Exists(localFilePath) Then
                Return
            End If

            If String.IsNullOrWhiteSpace(onlineFileName) Then
                Return
            End If

            defaultFilePassword = SessionManager.GetDefaultFilePasswordBytes()

            If defaultFilePassword Is Nothing OrElse defaultFilePassword.Length = 0 Then
                Return
            End If

            ' Set before the sync starts, so a failed or throwing sync is not repeated on a later
            ' close or profile change.
            _syncOnCloseAttempted = True
            SetStatus("Online-Synchronisierung beim Schließen wird ausgeführt …")

            ' GetAwaiter().GetResult() blocks the calling thread until the async sync completes.
            ' An exception from it goes to the Catch block below.
            Dim syncResult As UrlVaultOnlineSyncResult =
                UrlVaultOnlineSyncService.SyncOnlineVaultAsync(
                    storage,
                    onlineFileName,
                    localFilePath,
                    defaultFilePassword).GetAwaiter().GetResult()

            ' There are three outcomes. Success clears the unsynced-changes flag. A vault ID
            ' mismatch is left for the URL storage screen to resolve. Anything else, including a
            ' null result, reports the message or "Kein Ergebnis.".
            If syncResult IsNot Nothing AndAlso syncResult.Success Then
                _hasUnsyncedOnlineChanges = False
                SetStatus(If(String.IsNullOrWhiteSpace(syncResult.Message),
                             "Online-Synchronisierung beim Schließen erfolgreich.",
                             syncResult.Message))
            ElseIf syncResult IsNot Nothing AndAlso syncResult.IsVaultIdMismatch Then
                SetStatus("Online-Synchronisierung beim Schließen abgebrochen: Der Konflikt der Tresor-IDs muss im URL-Speicher entschieden werden.")
            Else
                SetStatus("Online-Synchronisierung beim Schließen fehlgeschlagen: " & If(syncResult?.Message, "Kein Ergebnis."))
            End If

        Catch ex As Exception
            ' Exceptions are only reported in the status line. _syncOnCloseAttempted keeps its
            ' value, so no retry happens.
            SetStatus("Online-Synchronisierung beim Schließen fehlgeschlagen: " & ex.Message)
        Finally
            ' Finally also runs on every early Return above, so both secret buffers are zeroed on
            ' all paths.
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(defaultFilePassword)
        End Try
    End Sub

    ''' <summary>
    ''' Stores null inputs as empty strings, so the IsNullOrWhiteSpace checks in the fallback
    ''' getters treat them the same as a missing value.
    ''' </summary>
    Private Sub RememberSyncTarget(profilePath As String, localFilePath As String, onlineFileName As String)
        _lastKnownSyncProfilePath = If(profilePath, String.Empty)
        _lastKnownSyncVaultFilePath = If(localFilePath, String.Empty)
        _lastKnownSyncOnlineFileName = If(onlineFileName, String.Empty)
    End Sub

    ''' <summary>
    ''' Prefers the currently loaded vault path and falls back to the remembered one, which may also
    ''' be empty.
    ''' </summary>
    Private Function GetBestKnownVaultFilePath() As String
        If Not String.IsNullOrWhiteSpace(_vaultFilePath) Then
            Return _vaultFilePath
        End If

        Return _lastKnownSyncVaultFilePath
    End Function

    ''' <summary>
    ''' The name configured in the URL settings wins. If it is blank, the last remembered online
    ''' file name is used instead.
    ''' </summary>
    Private Function GetBestKnownOnlineFileName(settings As UrlSettingsPayload) As String
        Dim configuredName As String = GetConfiguredOnlineVaultFileName(settings)

        If Not String.IsNullOrWhiteSpace(configuredName) Then
            Return configuredName
        End If

        Return _lastKnownSyncOnlineFileName
    End Function

    ''' <summary>
    ''' Counts online storage as configured only when host and user name are non-blank. Protocol,
    ''' port and credentials are not checked here.
    ''' </summary>
    Private Shared Function HasOnlineStorageConfigured(storage As StorageSettings) As Boolean
        If storage Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(storage.OnlineHost) Then Return False
        If String.IsNullOrWhiteSpace(storage.OnlineUserName) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A null source yields default settings. Properties are copied one by one, so a property added
    ''' to StorageSettings is dropped from the copy unless it is listed here.
    ''' </summary>
    Private Shared Function CloneStorageSettings(source As StorageSettings) As StorageSettings
        If source Is Nothing Then
            Return New StorageSettings()
        End If

        Return New StorageSettings With {
            .LocalStoragePath = source.LocalStoragePath,
            .OnlineProtocol = source.OnlineProtocol,
            .OnlineHost = source.OnlineHost,
            .OnlinePort = source.OnlinePort,
            .OnlineUserName = source.OnlineUserName,
            .OnlinePassword = source.OnlinePassword,
            .SshPrivateKeyPath = source.SshPrivateKeyPath,
            .SshPrivateKeyPassphrase = source.SshPrivateKeyPassphrase,
            .OnlineRemotePath = source.OnlineRemotePath,
            .BackupStoragePath = source.BackupStoragePath
        }
    End Function

    ''' <summary>
    ''' Both new-entry buttons, btnNewEntry and btnNewEntryRight, get the same tooltip text.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(txtSearch, "URL-Einträge durchsuchen", "Durchsucht Titel, URL, Bereich, Kategorie und Notiz.")
        SetHeimdallToolTip(btnClearSearch, "Suche leeren", "Entfernt den Suchtext und zeigt wieder alle URL-Einträge des gewählten Bereichs.")
        SetHeimdallToolTip(cmbAreaFilter, "Bereich filtern", "Legt fest, welche Bereiche in der Liste angezeigt werden. Die Auswahl wird als Startfilter gespeichert.")
        SetHeimdallToolTip(btnNewEntry, "Neuer URL-Eintrag", "Leert die Eingabefelder und bereitet einen neuen URL-Eintrag vor.")
        SetHeimdallToolTip(btnManualOnlineSync, "Online synchronisieren", "Synchronisiert den lokalen URL-Tresor mit dem eingerichteten Online-Speicher.")
        SetHeimdallToolTip(btnCleanupDeleteHistory, "Löschhistorie bereinigen", "Bereinigt die Löschhistorie des URL-Tresors unter Beachtung der aktiven Synchronisierung.")

        SetHeimdallToolTip(txtTitle, "Titel oder Beschreibung", "Bezeichnung des URL-Eintrags. Ein Titel ist zum Speichern erforderlich.")
        SetHeimdallToolTip(txtUrl, "URL", "Webadresse des Eintrags. Eine URL ist zum Speichern erforderlich.")
        SetHeimdallToolTip(btnOpenPrivateBrowser, "Privat öffnen", "Öffnet die eingegebene HTTP- oder HTTPS-Adresse in einer neuen privaten Heimdall-Browsersitzung.")
        SetHeimdallToolTip(cmbScope, "Bereich auswählen", "Ordnet den URL-Eintrag einem Bereich zu. Ein neuer Bereich kann direkt eingetragen werden.")
        SetHeimdallToolTip(cmbCategory, "Kategorie auswählen", "Ordnet den URL-Eintrag einer Kategorie des gewählten Bereichs zu. Eine neue Kategorie kann direkt eingetragen werden.")
        SetHeimdallToolTip(btnManageStructure, "Bereiche und Kategorien verwalten", "Öffnet die gemeinsame Verwaltung für Bereiche und Kategorien des URL-Tresors.")
        SetHeimdallToolTip(txtNote, "Notiz", "Speichert zusätzliche Informationen verschlüsselt zusammen mit dem URL-Eintrag.")
        SetHeimdallToolTip(btnSaveEntry, "URL-Eintrag speichern", "Speichert den aktuellen URL-Eintrag verschlüsselt im URL-Tresor.")
        SetHeimdallToolTip(btnDuplicateEntry, "URL-Eintrag duplizieren", "Erstellt aus dem ausgewählten URL-Eintrag eine bearbeitbare Kopie.")
        SetHeimdallToolTip(btnDeleteEntry, "URL-Eintrag löschen", "Löscht den ausgewählten URL-Eintrag. Die Wiederherstellungsfrist richtet sich nach den URL-Speicher-Einstellungen.")
        SetHeimdallToolTip(btnClearEditor, "Eingabefelder leeren", "Leert nur die Eingabefelder. Ein bereits gespeicherter URL-Eintrag wird dadurch nicht gelöscht.")
        SetHeimdallToolTip(btnNewEntryRight, "Neuer URL-Eintrag", "Leert die Eingabefelder und bereitet einen neuen URL-Eintrag vor.")
    End Sub

    ''' <summary>
    ''' Builds a two-line tooltip with a title and a wrapped body capped at 360 pixels. A null
    ''' element is skipped.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim content As New StackPanel()

        Dim titleBlock As New TextBlock() With {
            .Text = title
        }

        Dim bodyBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 360
        }

        ' TryFindResource returns Nothing for a missing key, and TryCast returns Nothing for a
        ' non-Style value, so the text blocks then keep their default look.
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        content.Children.Add(titleBlock)
        content.Children.Add(bodyBlock)

        element.ToolTip = New ToolTip() With {
            .Content = content
        }

        ' Lets the tooltip appear while the control is disabled, so disabled buttons still explain
        ' themselves.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return

        ' GetEntryAssembly can return Nothing when there is no managed entry point. In that case
        ' the assembly running this code supplies the version.
        Dim entryAssembly = System.Reflection.Assembly.GetEntryAssembly()

        If entryAssembly Is Nothing Then
            entryAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim assemblyVersion = entryAssembly.GetName().Version

        txtFooterVersion.Text =
        If(assemblyVersion Is Nothing,
        "Heimdall",
        $"Heimdall V{FormatDisplayVersion(assemblyVersion)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim parts As New List(Of Integer) From {
            version.Major,
            version.Minor
        }

        If version.Build > 0 OrElse version.Revision > 0 Then
            parts.Add(Math.Max(0, version.Build))
        End If

        If version.Revision > 0 Then
            parts.Add(version.Revision)
        End If


        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Loaded can fire again after re-parenting. The Closing handler is moved only when the host
    ''' window has changed, and the old subscription is removed first so the handler never runs
    ''' twice.
    ''' </summary>
    Private Sub UrlView_Loaded(sender As Object, e As RoutedEventArgs)
        Dim parentWindow = Window.GetWindow(Me)

        If parentWindow IsNot Nothing AndAlso Not Object.ReferenceEquals(parentWindow, _ownerWindow) Then
            If _ownerWindow IsNot Nothing Then
                RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
            End If

            _ownerWindow = parentWindow
            AddHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
        End If

        UpdateActionState()

        ' Loads or refreshes the vault for the active profile only while a session exists.
        If SessionManager.IsLoggedIn Then
            EnsureReadyForActiveProfile()
        End If
    End Sub
    ''' <summary>
    ''' The Closing handler and window reference are dropped only when the vault is unloaded on
    ''' leave. Otherwise the handler stays attached, and closing the window still runs the close
    ''' check.
    ''' </summary>
    Private Sub UrlView_Unloaded(sender As Object, e As RoutedEventArgs)
        If _preferences.UnloadVaultOnLeave Then
            If _ownerWindow IsNot Nothing Then
                RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
                _ownerWindow = Nothing
            End If

            UnloadVaultFromMemory()
        End If


    End Sub
    ''' <summary>
    ''' Cancels the window close when CanCloseOrNavigateAway refuses, for example while there are
    ''' unsaved edits.
    ''' </summary>
    Private Sub OwnerWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not CanCloseOrNavigateAway() Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Only a profile change triggers the close sync here. Every other reason goes straight to the
    ''' unload decision, which uses the logout preference.
    ''' </summary>
    Private Sub SessionManager_SessionEnding(reason As SessionEndReason)
        If reason = SessionEndReason.ProfileChange Then
            SyncOnlineOnCloseIfRequired("Profilwechsel")
        End If

        Dim unload As Boolean

        If reason = SessionEndReason.ProfileChange Then
            unload = _preferences.UnloadVaultOnProfileChange
        Else
            unload = _preferences.UnloadVaultOnLogout
        End If

        If unload Then
            UnloadVaultFromMemory()
        End If
    End Sub
    ''' <summary>
    ''' ClearEditor runs first. Each entry's data is wiped before _entries is emptied, so no entry
    ''' object keeps its contents after losing its list reference. The vault object is cleared
    ''' through UrlVaultFileService before the reference is dropped.
    ''' </summary>
    Public Sub UnloadVaultFromMemory()
        ClearEditor()
        ClearAllEntrySensitiveData()
        _entries.Clear()
        _tombstones.Clear()
        WPFLernenUI.Heimdall.Services.UrlVaultFileService.ClearSensitiveData(_currentVault)
        _currentVault = Nothing
        _currentEntry = Nothing
        _vaultId = String.Empty
        _vaultFilePath = String.Empty
        _loadedProfilePath = String.Empty
        _isReady = False
        SetEditorDirty(False)
        UpdateListStatus()
    End Sub

    ''' <summary>
    ''' Null items in the list are skipped by the null-conditional call.
    ''' </summary>
    Private Sub ClearAllEntrySensitiveData()
        For Each entry As UrlEntry In _entries
            entry?.ClearAllData()
        Next
    End Sub

    ''' <summary>
    ''' Ignores the message while txtStatus is not available.
    ''' </summary>
    Private Sub SetStatus(message As String)
        If txtStatus IsNot Nothing Then
            txtStatus.Text = message
        End If
    End Sub
    ''' <summary>
    ''' Trims the title before adding the suffix. "  Mail " becomes "Mail – Kopie", and a null or
    ''' blank title becomes "Kopie".
    ''' </summary>
    Private Shared Function MakeCopyTitle(title As String) As String
        Dim normalized As String = If(title, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(normalized) Then
            Return "Kopie"
        End If

        Return normalized & " – Kopie"
    End Function
    ''' <summary>
    ''' Null-tolerant wrapper, so Finally blocks can zero buffers that were never assigned.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer IsNot Nothing Then
            System.Security.Cryptography.CryptographicOperations.ZeroMemory(buffer)
        End If
    End Sub

End Class
