' Loads the signed-in profile's encrypted payload, shows its notes preferences in checkboxes and a
' seconds combo box, and writes the edited values back on save. The constructor builds tooltips
' and the version footer, then calls LoadSettings. On success, _payload holds the decrypted
' profile and is shared by ApplyPayloadToControls, btnSave_Click and UpdateFooterVaultId. Load and
' save each fetch the root secret from SessionManager and zero the returned array in Finally.
' While controls are being filled, _isLoading mutes SyncOption_Changed, and the sync checkboxes
' are enabled or disabled once afterwards.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Public Class NotesSettingsView

    ''' <summary>
    ''' True only inside ApplyPayloadToControls, so that IsChecked assignments made in code do not
    ''' run SyncOption_Changed's logic.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' Stays Nothing when LoadSettings returns before calling the service (not signed in, no key),
    ''' and btnSave_Click refuses to save in that state.
    ''' </summary>
    Private _payload As ProfilePayload
    ''' <summary>
    ''' Remembered so that closing the help slider can give keyboard focus back; it is Nothing if
    ''' the sender was not a Button, and then closing moves no focus.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' All four help handlers go through here with a path relative to the help content, so the
    ''' focus bookkeeping lives in one place.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        NotesSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub DeleteUndoHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Notes/LoeschenUndWiederherstellen.json")
    End Sub

    Private Sub SecurityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Notes/SperrenUndSicherheit.json")
    End Sub

    Private Sub SyncHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Notes/OnlineSynchronisierung.json")
    End Sub

    Private Sub BackupHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Notes/Sicherung.json")
    End Sub

    ''' <summary>
    ''' Runs when the slider closes and returns focus to the button that opened it, which lets
    ''' keyboard users continue where they were.
    ''' </summary>
    Private Sub NotesSettingsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' LoadSettings runs last so its UpdateFooterVaultId call can attach a tooltip after
    ''' ConfigureToolTips, and so a failed load disables a view that is already fully built.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()
        LoadSettings()
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(chkDeleteUndoEnabled, "Löschen rückgängig machen", "Bietet nach dem Löschen für kurze Zeit eine Möglichkeit zur Wiederherstellung an.")
        SetHeimdallToolTip(cmbDeleteUndoSeconds, "Dauer des Rückgängig-Fensters", "Legt fest, wie lange nach dem Löschen eine Wiederherstellung angeboten wird.")
        SetHeimdallToolTip(chkUnloadVaultOnLeave, "Tresor beim Verlassen entladen", "Entfernt den geöffneten Tresor aus dem Arbeitsspeicher, wenn diese Ansicht verlassen wird.")
        SetHeimdallToolTip(chkUnloadVaultOnLogout, "Tresor beim Abmelden entladen", "Entfernt geladene Tresordaten aus dem Arbeitsspeicher, wenn das Profil abgemeldet wird.")
        SetHeimdallToolTip(chkUnloadVaultOnProfileChange, "Tresor beim Profilwechsel entladen", "Entfernt geladene Tresordaten, bevor zu einem anderen Profil gewechselt wird.")
        SetHeimdallToolTip(chkUseOnlineStorage, "Online-Speicher verwenden", "Erlaubt diesem Tresor die Synchronisierung mit dem in den allgemeinen Speichereinstellungen eingerichteten Online-Speicher.")
        SetHeimdallToolTip(chkSyncOnOpen, "Beim Öffnen synchronisieren", "Startet beim Öffnen des Tresors automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(chkSyncOnClose, "Beim Schließen synchronisieren", "Startet beim Schließen des Tresors automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(chkSyncAfterSave, "Nach Änderungen synchronisieren", "Startet nach dem Speichern von Änderungen automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(chkUseBackupStorage, "Sicherungsspeicher verwenden", "Verwendet den in den allgemeinen Speichereinstellungen eingerichteten Sicherungsordner für zusätzliche Sicherungskopien.")
        SetHeimdallToolTip(btnSave, "Einstellungen speichern", "Speichert diese Einstellungen verschlüsselt im aktiven Profil.")
    End Sub

    ''' <summary>
    ''' TryFindResource plus TryCast leaves Style as Nothing when a style key is missing, instead of
    ''' throwing. Calling this again on the same element replaces the earlier tooltip, which
    ''' UpdateFooterVaultId relies on.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim content As New StackPanel()
        Dim titleBlock As New TextBlock With {.Text = title}
        Dim bodyBlock As New TextBlock With {.Text = text, .Margin = New Thickness(0, 6, 0, 0), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 400}

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        content.Children.Add(titleBlock)
        content.Children.Add(bodyBlock)
        element.ToolTip = New ToolTip With {.Content = content}
        ' Keeps tooltips visible on disabled controls, such as sync options disabled by
        ' UpdateSyncOptionState or the whole view after a failed load.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' The footer element is looked up by name, so a layout without it is skipped silently.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim txt = TryCast(FindName("txtFooterVersion"), TextBlock)
        If txt Is Nothing Then Return

        Dim asm = Assembly.GetEntryAssembly()
        ' GetEntryAssembly can return Nothing, for example when the code is hosted from unmanaged
        ' code, so the assembly holding this class is used instead.
        If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()
        Dim version = asm.GetName().Version
        txt.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim text = version.Major.ToString() & "." & version.Minor.ToString()
        If version.Build > 0 OrElse version.Revision > 0 Then
            text &= "." & Math.Max(0, version.Build).ToString()
        End If
        If version.Revision > 0 Then
            text &= "." & version.Revision.ToString()
        End If
        Return text
    End Function

    ''' <summary>
    ''' Every failure path sets a status message and disables the whole view, so the user cannot
    ''' save over a profile that did not load. The Returns inside Try still run the Finally.
    ''' </summary>
    Private Sub LoadSettings()
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            txtStatus.Text = "Bitte zuerst anmelden."
            Me.IsEnabled = False
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim loadError As String = Nothing
        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            ' An empty array is treated the same as a missing key.
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                txtStatus.Text = "Der Profil-Schlüssel ist nicht verfügbar."
                Me.IsEnabled = False
                Return
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, _payload, loadError) Then
                txtStatus.Text = "Einstellungen konnten nicht geladen werden: " & loadError
                Me.IsEnabled = False
                Return
            End If

            ' Must run before ApplyPayloadToControls, because its With block reads
            ' NotesPreferences and would fail on Nothing.
            EnsureNotesConfiguration(_payload)
            ApplyPayloadToControls()
            UpdateFooterVaultId()
            txtStatus.Text = "Notizen-Einstellungen geladen."
        Catch ex As Exception
            txtStatus.Text = "Einstellungen konnten nicht geladen werden: " & ex.Message
            Me.IsEnabled = False
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    Private Sub ApplyPayloadToControls()
        _isLoading = True

        Try
            With _payload.NotesPreferences
                chkDeleteUndoEnabled.IsChecked = .DeleteUndoEnabled
                ' Stored values outside 5..30 are shown as 10, for example 45 or 0 both display
                ' 10. If no item is tagged 10, SelectComboInteger falls back to the first item.
                SelectComboInteger(cmbDeleteUndoSeconds, ClampInteger(.DeleteUndoSeconds, 5, 30, 10))
                chkUnloadVaultOnLeave.IsChecked = .UnloadVaultOnLeave
                chkUnloadVaultOnLogout.IsChecked = .UnloadVaultOnLogout
                chkUnloadVaultOnProfileChange.IsChecked = .UnloadVaultOnProfileChange
                chkUseOnlineStorage.IsChecked = .UseOnlineStorage
                chkSyncOnOpen.IsChecked = .SyncOnOpen
                chkSyncAfterSave.IsChecked = .SyncAfterSave
                chkSyncOnClose.IsChecked = .SyncOnClose
                chkUseBackupStorage.IsChecked = .UseBackupStorage
            End With
        Finally
            _isLoading = False
            UpdateSyncOptionState()
        End Try
    End Sub

    Private Sub SyncOption_Changed(sender As Object, e As RoutedEventArgs)
        If _isLoading Then Return
        UpdateSyncOptionState()
    End Sub

    ''' <summary>
    ''' The three sync checkboxes keep their checked state when disabled, so values saved while
    ''' online storage is off may still be True.
    ''' </summary>
    Private Sub UpdateSyncOptionState()
        Dim onlineStorageEnabled = chkUseOnlineStorage.IsChecked.GetValueOrDefault(False)
        chkSyncOnOpen.IsEnabled = onlineStorageEnabled
        chkSyncAfterSave.IsEnabled = onlineStorageEnabled
        chkSyncOnClose.IsEnabled = onlineStorageEnabled
    End Sub

    ''' <summary>
    ''' Control values are copied into _payload before the key is fetched. If the key or the write
    ''' fails, the in-memory payload already holds the edits while the file does not.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If _payload Is Nothing Then
            txtStatus.Text = "Die Profileinstellungen sind nicht verfügbar."
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim saveError As String = Nothing
        Try
            EnsureNotesConfiguration(_payload)

            With _payload.NotesPreferences
                ' A null IsChecked (indeterminate) falls back per option: True for undo and
                ' unloading, and False for online storage, sync and backup.
                .DeleteUndoEnabled = chkDeleteUndoEnabled.IsChecked.GetValueOrDefault(True)
                ' Returns 10 when nothing is selected or the selected item's Tag is not an
                ' integer.
                .DeleteUndoSeconds = GetSelectedComboInteger(cmbDeleteUndoSeconds, 10)
                .UnloadVaultOnLeave = chkUnloadVaultOnLeave.IsChecked.GetValueOrDefault(True)
                .UnloadVaultOnLogout = chkUnloadVaultOnLogout.IsChecked.GetValueOrDefault(True)
                .UnloadVaultOnProfileChange = chkUnloadVaultOnProfileChange.IsChecked.GetValueOrDefault(True)
                .UseOnlineStorage = chkUseOnlineStorage.IsChecked.GetValueOrDefault(False)
                .SyncOnOpen = chkSyncOnOpen.IsChecked.GetValueOrDefault(False)
                .SyncAfterSave = chkSyncAfterSave.IsChecked.GetValueOrDefault(False)
                .SyncOnClose = chkSyncOnClose.IsChecked.GetValueOrDefault(False)
                .UseBackupStorage = chkUseBackupStorage.IsChecked.GetValueOrDefault(False)
            End With

            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                txtStatus.Text = "Der Profil-Schlüssel ist nicht verfügbar."
                Return
            End If

            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, _payload, saveError) Then
                txtStatus.Text = "Einstellungen konnten nicht gespeichert werden: " & saveError
                Return
            End If

            UpdateFooterVaultId()
            txtStatus.Text = "Notizen-Einstellungen gespeichert."
        Catch ex As Exception
            txtStatus.Text = "Einstellungen konnten nicht gespeichert werden: " & ex.Message
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Notes file names follow the password manager's names whenever those are set, and they
    ''' overwrite any existing notes names. Example: LocalFileName "D:\v\Work.kdb" with an empty
    ''' OnlineFileName gives both names "Work.hnv". Without password manager names, the notes' own
    ''' names are kept in base form, and a blank online name falls back to the local one.
    ''' </summary>
    Private Shared Sub EnsureNotesConfiguration(payload As ProfilePayload)
        If payload.Notes Is Nothing Then payload.Notes = New NotesSettingsPayload()
        If payload.NotesPreferences Is Nothing Then payload.NotesPreferences = New NotesPreferencesPayload()

        Dim sourceLocalFileName = String.Empty
        Dim sourceOnlineFileName = String.Empty

        If payload.PasswordManager IsNot Nothing Then
            sourceLocalFileName = If(payload.PasswordManager.LocalFileName, String.Empty)
            sourceOnlineFileName = If(payload.PasswordManager.OnlineFileName, String.Empty)
            If String.IsNullOrWhiteSpace(sourceOnlineFileName) Then sourceOnlineFileName = sourceLocalFileName
        End If

        If String.IsNullOrWhiteSpace(sourceLocalFileName) Then sourceLocalFileName = payload.Notes.LocalFileName
        If String.IsNullOrWhiteSpace(sourceOnlineFileName) Then
            sourceOnlineFileName = If(String.IsNullOrWhiteSpace(payload.Notes.OnlineFileName), sourceLocalFileName, payload.Notes.OnlineFileName)
        End If

        payload.Notes.LocalFileName = DeriveNotesFileName(sourceLocalFileName, payload.ProfileName)
        payload.Notes.OnlineFileName = DeriveNotesFileName(sourceOnlineFileName, payload.ProfileName)
    End Sub

    ''' <summary>
    ''' Strips the directory and extension from the trimmed source, then falls back to the profile
    ''' name and finally to "NotesVault", always adding ".hnv". Path exceptions are swallowed so
    ''' that a bad name only moves on to the next fallback. Example: source empty, profile
    ''' "my.profile" gives "my.hnv".
    ''' </summary>
    Private Shared Function DeriveNotesFileName(sourceFileName As String, profileName As String) As String
        Dim baseName = String.Empty
        Try
            baseName = Path.GetFileNameWithoutExtension(Path.GetFileName((If(sourceFileName, String.Empty)).Trim()))
        Catch
        End Try

        If String.IsNullOrWhiteSpace(baseName) Then
            Try
                baseName = Path.GetFileNameWithoutExtension((If(profileName, String.Empty)).Trim())
            Catch
            End Try
        End If

        If String.IsNullOrWhiteSpace(baseName) Then baseName = "NotesVault"
        Return baseName & ".hnv"
    End Function

    ''' <summary>
    ''' Returns an empty string, never a partial name, when the base name is blank, contains an
    ''' invalid file-name character, or Path throws. Otherwise it returns the base name with ".hnv".
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String
        Try
            Dim fileName = Path.GetFileNameWithoutExtension(Path.GetFileName((If(value, String.Empty)).Trim()))
            If String.IsNullOrWhiteSpace(fileName) Then Return String.Empty
            For Each c As Char In Path.GetInvalidFileNameChars()
                If fileName.Contains(c) Then Return String.Empty
            Next
            Return fileName & ".hnv"
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Matches only ComboBoxItem entries whose Tag parses as an integer. Other items are skipped.
    ''' With no match, the first item is selected, and an empty combo box keeps its current
    ''' selection.
    ''' </summary>
    Private Shared Sub SelectComboInteger(comboBox As ComboBox, value As Integer)
        For Each item As Object In comboBox.Items
            Dim comboItem = TryCast(item, ComboBoxItem)
            Dim parsedValue As Integer
            If comboItem IsNot Nothing AndAlso comboItem.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(comboItem.Tag), parsedValue) AndAlso parsedValue = value Then
                comboBox.SelectedItem = comboItem
                Return
            End If
        Next

        If comboBox.Items.Count > 0 Then comboBox.SelectedIndex = 0
    End Sub

    Private Shared Function GetSelectedComboInteger(comboBox As ComboBox, fallback As Integer) As Integer
        Dim comboItem = TryCast(comboBox.SelectedItem, ComboBoxItem)
        Dim parsedValue As Integer
        If comboItem IsNot Nothing AndAlso comboItem.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(comboItem.Tag), parsedValue) Then
            Return parsedValue
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Values out of range are replaced by the fallback, not moved to the nearest bound, so 31 with
    ''' bounds 5..30 and fallback 10 gives 10, not 30.
    ''' </summary>
    Private Shared Function ClampInteger(value As Integer, minimum As Integer, maximum As Integer, fallback As Integer) As Integer
        If value < minimum OrElse value > maximum Then Return fallback
        Return value
    End Function

    ''' <summary>
    ''' Reads the vault id from the payload after load and after save. A missing payload, Notes or
    ''' VaultId shows a dash, and the tooltip text follows the same choice.
    ''' </summary>
    Private Sub UpdateFooterVaultId()
        If txtFooterVaultId Is Nothing Then Return

        Dim vaultId As String = String.Empty
        If _payload IsNot Nothing AndAlso _payload.Notes IsNot Nothing Then
            vaultId = If(_payload.Notes.VaultId, String.Empty).Trim()
        End If

        txtFooterVaultId.Text = If(String.IsNullOrWhiteSpace(vaultId), "Tresor-ID: —", "Tresor-ID: " & vaultId)
        SetHeimdallToolTip(
            txtFooterVaultId,
            "Tresor-ID",
            If(String.IsNullOrWhiteSpace(vaultId), "Für den Notiztresor ist noch keine Tresor-ID vorhanden.", "Eindeutige Kennung dieses Notiztresors: " & vaultId))
    End Sub

    ''' <summary>
    ''' Overwrites the array in place, so only the array actually passed in is cleared. Nothing is a
    ''' no-op because a Return can happen before the secret is fetched.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer() As Byte)
        If buffer Is Nothing Then Return
        Security.Cryptography.CryptographicOperations.ZeroMemory(buffer)
    End Sub

End Class
