' Manages the lifecycle of the notes view and holds small helpers. Loaded hooks the host window's
' Closing event, so closing can be vetoed through CanCloseOrNavigateAway. If a session is active,
' Loaded also calls EnsureReadyForActiveProfile. Unloaded and SessionEnding both lead to
' UnloadVaultFromMemory, each gated by its own preference. UnloadVaultFromMemory wipes entry data,
' tombstones, the vault and the path fields, and clears the ready flag. The helpers build styled
' tooltips, show the assembly version in the footer, and derive copy titles, status text, zeroed
' buffers and cloned storage settings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.ViewModels
Imports WPFLernenUI.Heimdall.Windows
Imports WPFLernenUI.Services

Partial Public Class NotesView
    Inherits UserControl

    ''' <summary>
    ''' Online storage counts as configured only when both host and user name contain non-whitespace
    ''' text; protocol, port and credentials are not checked here.
    ''' </summary>
    Private Shared Function HasOnlineStorageConfigured(storage As StorageSettings) As Boolean
        Return storage IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(storage.OnlineHost) AndAlso
               Not String.IsNullOrWhiteSpace(storage.OnlineUserName)
    End Function

    ''' <summary>
    ''' Copies all ten settings into a new object, so assigning properties on the copy leaves the
    ''' source untouched. A Nothing source yields default settings instead of Nothing.
    ''' </summary>
    Private Shared Function CloneStorageSettings(source As StorageSettings) As StorageSettings
        If source Is Nothing Then Return New StorageSettings()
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
    ''' Each control gets a two-part tooltip; both "new note" buttons share the same text.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(txtSearch, "Notizen durchsuchen", "Durchsucht Titel, Bereich, Kategorie und Notizinhalt.")
        SetHeimdallToolTip(btnClearSearch, "Suche leeren", "Entfernt den Suchtext und zeigt wieder alle Notizen des gewählten Bereichs.")
        SetHeimdallToolTip(cmbAreaFilter, "Bereich filtern", "Legt fest, welche Bereiche in der Liste angezeigt werden. Die Auswahl wird als Startfilter gespeichert.")
        SetHeimdallToolTip(btnNewEntry, "Neue Notiz", "Leert die Eingabefelder und bereitet eine neue Notiz vor.")
        SetHeimdallToolTip(btnManualOnlineSync, "Online synchronisieren", "Synchronisiert den lokalen Notiztresor mit dem eingerichteten Online-Speicher.")
        SetHeimdallToolTip(btnCleanupDeleteHistory, "Löschhistorie bereinigen", "Bereinigt die Löschhistorie des Notiztresors unter Beachtung der aktiven Synchronisierung.")
        SetHeimdallToolTip(txtTitle, "Titel", "Titel der Notiz. Ein Titel ist zum Speichern erforderlich.")
        SetHeimdallToolTip(cmbScope, "Bereich auswählen", "Ordnet die Notiz einem Bereich zu. Ein neuer Bereich kann direkt eingetragen werden.")
        SetHeimdallToolTip(cmbCategory, "Kategorie auswählen", "Ordnet die Notiz einer Kategorie des gewählten Bereichs zu. Eine neue Kategorie kann direkt eingetragen werden.")
        SetHeimdallToolTip(btnManageStructure, "Bereiche und Kategorien verwalten", "Öffnet die Verwaltung für Bereiche und Kategorien des Notiztresors.")
        SetHeimdallToolTip(txtContent, "Notizinhalt", "Enthält den verschlüsselten Inhalt der Notiz. Mehrzeiliger Text und Tabulatoren werden unterstützt.")
        SetHeimdallToolTip(btnSaveEntry, "Notiz speichern", "Speichert die aktuelle Notiz verschlüsselt im Notiztresor.")
        SetHeimdallToolTip(btnDuplicateEntry, "Notiz duplizieren", "Erstellt aus der ausgewählten Notiz eine bearbeitbare Kopie.")
        SetHeimdallToolTip(btnDeleteEntry, "Notiz löschen", "Löscht die ausgewählte Notiz. Die Wiederherstellungsfrist richtet sich nach den Notizen-Einstellungen.")
        SetHeimdallToolTip(btnClearEditor, "Eingabefelder leeren", "Leert nur die Eingabefelder. Eine bereits gespeicherte Notiz wird dadurch nicht gelöscht.")
        SetHeimdallToolTip(btnNewEntryRight, "Neue Notiz", "Leert die Eingabefelder und bereitet eine neue Notiz vor.")
    End Sub

    ''' <summary>
    ''' A Nothing element is ignored. If a style resource is missing or is not a Style, TryCast
    ''' yields Nothing and the TextBlock keeps its default look. The body wraps at 360 units and
    ''' sits 6 units below the title.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then
            Return
        End If

        Dim tipPanel As New StackPanel()
        Dim titleBlock As New TextBlock With {.Text = title}
        Dim bodyBlock As New TextBlock With {.Text = text, .Margin = New Thickness(0, 6, 0, 0), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 360}
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)
        tipPanel.Children.Add(titleBlock)
        tipPanel.Children.Add(bodyBlock)
        element.ToolTip = New ToolTip() With {.Content = tipPanel}
        ' Lets the tooltip appear even while the control is disabled, for example when an action
        ' is unavailable.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then
            Return
        End If

        ' The entry assembly can be Nothing when the code is hosted without a managed entry point;
        ' the executing assembly is the fallback.
        Dim appAssembly As Assembly = Assembly.GetEntryAssembly()
        If appAssembly Is Nothing Then
            appAssembly = Assembly.GetExecutingAssembly()
        End If

        Dim appVersion As Version = appAssembly.GetName().Version
        ' Without a version, only the product name is shown.
        txtFooterVersion.Text = If(appVersion Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(appVersion)}")
    End Sub

    Private Shared Function FormatDisplayVersion(sourceVersion As Version) As String
        If sourceVersion Is Nothing Then
            Return String.Empty
        End If

        Dim parts As New List(Of Integer) From {
            sourceVersion.Major,
            sourceVersion.Minor
        }

        If sourceVersion.Build > 0 OrElse sourceVersion.Revision > 0 Then
            parts.Add(Math.Max(0, sourceVersion.Build))
        End If

        If sourceVersion.Revision > 0 Then
            parts.Add(sourceVersion.Revision)
        End If

        Return String.Join(".", parts)
    End Function

    Private Sub NotesView_Loaded(sender As Object, e As RoutedEventArgs)
        Dim ownerWindow As Window = Window.GetWindow(Me)

        ' Loaded can fire repeatedly. The reference check keeps Closing from being subscribed
        ' twice to the same window. When the view moves to another window, the old window's
        ' handler is removed first.
        If ownerWindow IsNot Nothing AndAlso Not ReferenceEquals(ownerWindow, _ownerWindow) Then
            If _ownerWindow IsNot Nothing Then
                RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
            End If

            _ownerWindow = ownerWindow
            AddHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
        End If

        UpdateActionState()

        If SessionManager.IsLoggedIn Then
            EnsureReadyForActiveProfile()
        End If
    End Sub

    ''' <summary>
    ''' The Closing handler and the vault stay in place unless the preference asks to unload on
    ''' leaving. Otherwise closing the window is still guarded.
    ''' </summary>
    Private Sub NotesView_Unloaded(sender As Object, e As RoutedEventArgs)
        If _preferences.UnloadVaultOnLeave Then
            If _ownerWindow IsNot Nothing Then
                RemoveHandler _ownerWindow.Closing, AddressOf OwnerWindow_Closing
                _ownerWindow = Nothing
            End If

            UnloadVaultFromMemory()
        End If
    End Sub

    Private Sub OwnerWindow_Closing(sender As Object, e As CancelEventArgs)
        ' A false result cancels the window close and keeps the window open.
        If Not CanCloseOrNavigateAway() Then
            e.Cancel = True
        End If
    End Sub

    Private Sub SessionManager_SessionEnding(reason As SessionEndReason)
        ' The sync runs before any unloading below, while the vault is still held in memory.
        If reason = SessionEndReason.ProfileChange Then
            SyncOnlineOnCloseIfRequired("Profilwechsel")
        End If

        Dim shouldUnload As Boolean
        ' Only a profile change uses its own preference; every other end reason falls back to the
        ' logout preference.
        Select Case reason
            Case SessionEndReason.ProfileChange
                shouldUnload = _preferences.UnloadVaultOnProfileChange
            Case Else
                shouldUnload = _preferences.UnloadVaultOnLogout
        End Select

        If shouldUnload Then
            UnloadVaultFromMemory()
        End If
    End Sub

    ''' <summary>
    ''' Order matters here. Each entry's data is wiped before the list is cleared; clearing it first
    ''' would leave ClearAllEntrySensitiveData with nothing to reach. The vault's data is cleared
    ''' through the service before its reference is dropped. The dirty flag is reset so the emptied
    ''' editor carries no pending change.
    ''' </summary>
    Public Sub UnloadVaultFromMemory()
        ClearEditor()
        ClearAllEntrySensitiveData()
        _entries.Clear()
        _tombstones.Clear()
        NotesVaultFileService.ClearSensitiveData(_currentVault)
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
    ''' Nothing items in the list are skipped.
    ''' </summary>
    Private Sub ClearAllEntrySensitiveData()
        For Each entry As NotesEntry In _entries
            If entry IsNot Nothing Then
                entry.ClearAllData()
            End If
        Next
    End Sub

    ''' <summary>
    ''' This is a no-op while the status TextBlock does not exist.
    ''' </summary>
    Private Sub SetStatus(message As String)
        If txtStatus Is Nothing Then
            Return
        End If

        txtStatus.Text = message
    End Sub

    ''' <summary>
    ''' Nothing or blank titles give "Kopie". Otherwise the trimmed title gets " – Kopie" appended,
    ''' so " Plan " becomes "Plan – Kopie".
    ''' </summary>
    Private Shared Function MakeCopyTitle(title As String) As String
        Dim trimmedTitle As String = If(title, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(trimmedTitle) Then
            Return "Kopie"
        End If

        Return trimmedTitle & " – Kopie"
    End Function

    ''' <summary>
    ''' Null-tolerant wrapper around CryptographicOperations.ZeroMemory, which overwrites every byte
    ''' of the buffer with zero.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then
            Return
        End If

        CryptographicOperations.ZeroMemory(buffer)
    End Sub

End Class
