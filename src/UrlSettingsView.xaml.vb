' Lets a logged-in user view and edit the URL vault preferences stored in the encrypted profile
' payload. The constructor builds tooltips and shows the entry assembly version. It then loads the
' payload with a copy of the session root secret, fills in missing URL sections and file names,
' and copies the preferences into the checkboxes and the combo box. Saving writes the control
' states back into the same _payload instance and stores it with a fresh secret copy, which is
' zeroed in a Finally block. The help buttons open a slider panel, and keyboard focus returns to
' the clicked button when the panel closes.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Help

Partial Public Class UrlSettingsView
    Inherits UserControl

    ''' <summary>
    ''' Set only while ApplyPayloadToControls writes control values, so SyncOption_Changed ignores
    ''' the change events those writes raise.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' Loaded in LoadSettings and mutated in place by btnSave_Click, which refuses to save while it
    ''' is Nothing.
    ''' </summary>
    Private _payload As ProfilePayload
    ''' <summary>
    ''' TryCast leaves this Nothing when the sender is not a Button, and then closing the help panel
    ''' moves no focus.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Remembers the invoking button before showing help so that UrlSettingsHelpSlider_Closed can
    ''' give focus back to it.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        UrlSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub DeleteUndoHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Url/LoeschenUndWiederherstellen.json")
    End Sub

    Private Sub SecurityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Url/SperrenUndSicherheit.json")
    End Sub

    Private Sub SyncHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Url/OnlineSynchronisierung.json")
    End Sub

    Private Sub BackupHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Url/Sicherung.json")
    End Sub

    ''' <summary>
    ''' Focus goes back to the last help button because the slider held focus while it was open.
    ''' </summary>
    Private Sub UrlSettingsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' LoadSettings runs last because ApplyPayloadToControls and UpdateFooterVaultId need the
    ''' controls that InitializeComponent creates.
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
    ''' Elements that are Nothing are skipped. A style key that is not found makes TryCast return
    ''' Nothing, so the text block keeps its default style. ShowOnDisabled keeps tooltips visible on
    ''' the sync checkboxes and on the whole view while they are disabled.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then
            Return
        End If

        Dim tooltipPanel As New StackPanel()
        Dim titleBlock As New TextBlock() With {
            .Text = title
        }
        Dim bodyBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 400
        }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        tooltipPanel.Children.Add(titleBlock)
        tooltipPanel.Children.Add(bodyBlock)

        element.ToolTip = New ToolTip() With {.Content = tooltipPanel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        ' FindName returns Nothing when no element has that name, and then the footer is left
        ' untouched.
        Dim versionTextBlock = TryCast(FindName("txtFooterVersion"), TextBlock)
        If versionTextBlock Is Nothing Then
            Return
        End If

        Dim entryAssembly As Assembly = Assembly.GetEntryAssembly()

        ' GetEntryAssembly can return Nothing, so the executing assembly's version is shown
        ' instead.
        If entryAssembly Is Nothing Then
            entryAssembly = Assembly.GetExecutingAssembly()
        End If

        Dim assemblyVersion = entryAssembly.GetName().Version
        versionTextBlock.Text = If(assemblyVersion Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(assemblyVersion))
    End Sub

    Private Shared Function FormatDisplayVersion(versionInfo As Version) As String
        If versionInfo Is Nothing Then
            Return String.Empty
        End If

        Dim formattedVersion As String = versionInfo.Major.ToString() & "." & versionInfo.Minor.ToString()

        If versionInfo.Build > 0 OrElse versionInfo.Revision > 0 Then
            formattedVersion &= "." & Math.Max(0, versionInfo.Build).ToString()
        End If

        If versionInfo.Revision > 0 Then
            formattedVersion &= "." & versionInfo.Revision.ToString()
        End If

        Return formattedVersion
    End Function

    ''' <summary>
    ''' Any failure shows a status text and disables the whole view, which blocks editing and
    ''' saving. The Finally block also runs on the early Returns inside Try, so the secret copy is
    ''' zeroed on every path.
    ''' </summary>
    Private Sub LoadSettings()
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            txtStatus.Text = "Bitte zuerst anmelden."
            IsEnabled = False
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim errorMessage As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                txtStatus.Text = "Der Profil-Schlüssel ist nicht verfügbar."
                IsEnabled = False
                Return
            End If

            ' When this returns False, the status shows errorMessage as the loader left it.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, _payload, errorMessage) Then
                txtStatus.Text = "Einstellungen konnten nicht geladen werden: " & errorMessage
                IsEnabled = False
                Return
            End If

            ' This must run before ApplyPayloadToControls, which reads _payload.UrlPreferences
            ' without a null check.
            EnsureUrlConfiguration(_payload)
            ApplyPayloadToControls()
            UpdateFooterVaultId()
            txtStatus.Text = "URL-Tresor-Einstellungen geladen."
        Catch ex As Exception
            txtStatus.Text = "Einstellungen konnten nicht geladen werden: " & ex.Message
            IsEnabled = False
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' The Finally block clears _isLoading even if a control assignment throws. It then applies the
    ''' sync enabled state once, because the change handler skipped it during loading.
    ''' </summary>
    Private Sub ApplyPayloadToControls()
        _isLoading = True

        Try
            Dim preferences = _payload.UrlPreferences

            chkDeleteUndoEnabled.IsChecked = preferences.DeleteUndoEnabled
            ' Stored seconds outside 5 to 30 are replaced by 10, not clamped. For example, 45
            ' becomes 10 and 20 stays 20. If no item carries the tag 20, the first item is
            ' selected.
            SelectComboInteger(cmbDeleteUndoSeconds, ClampInteger(preferences.DeleteUndoSeconds, 5, 30, 10))

            chkUnloadVaultOnLeave.IsChecked = preferences.UnloadVaultOnLeave
            chkUnloadVaultOnLogout.IsChecked = preferences.UnloadVaultOnLogout
            chkUnloadVaultOnProfileChange.IsChecked = preferences.UnloadVaultOnProfileChange

            chkUseOnlineStorage.IsChecked = preferences.UseOnlineStorage
            chkSyncOnOpen.IsChecked = preferences.SyncOnOpen
            chkSyncAfterSave.IsChecked = preferences.SyncAfterSave
            chkSyncOnClose.IsChecked = preferences.SyncOnClose
            chkUseBackupStorage.IsChecked = preferences.UseBackupStorage
        Finally
            _isLoading = False
            UpdateSyncOptionState()
        End Try
    End Sub

    Private Sub SyncOption_Changed(sender As Object, e As RoutedEventArgs)
        If _isLoading Then
            Return
        End If

        UpdateSyncOptionState()
    End Sub

    ''' <summary>
    ''' An unchecked or indeterminate online storage box disables the three sync options. Their
    ''' checked state is not changed, so save still stores whatever they show.
    ''' </summary>
    Private Sub UpdateSyncOptionState()
        Dim hasOnlineStorage = chkUseOnlineStorage.IsChecked.GetValueOrDefault(False)
        chkSyncOnOpen.IsEnabled = hasOnlineStorage
        chkSyncAfterSave.IsEnabled = hasOnlineStorage
        chkSyncOnClose.IsEnabled = hasOnlineStorage
    End Sub

    ''' <summary>
    ''' Preferences are copied into _payload before the secret is fetched. If the key is missing or
    ''' the save fails, the in-memory payload already holds the new values, but the file does not.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If _payload Is Nothing Then
            txtStatus.Text = "Die Profileinstellungen sind nicht verfügbar."
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim errorMessage As String = Nothing

        Try
            EnsureUrlConfiguration(_payload)

            Dim preferences = _payload.UrlPreferences
            ' Null checkbox states fall back to True for the undo and unload options and to False
            ' for the online, sync and backup options.
            preferences.DeleteUndoEnabled = chkDeleteUndoEnabled.IsChecked.GetValueOrDefault(True)
            ' 10 is stored when nothing is selected or the selected tag is not an integer.
            preferences.DeleteUndoSeconds = GetSelectedComboInteger(cmbDeleteUndoSeconds, 10)
            preferences.UnloadVaultOnLeave = chkUnloadVaultOnLeave.IsChecked.GetValueOrDefault(True)
            preferences.UnloadVaultOnLogout = chkUnloadVaultOnLogout.IsChecked.GetValueOrDefault(True)
            preferences.UnloadVaultOnProfileChange = chkUnloadVaultOnProfileChange.IsChecked.GetValueOrDefault(True)
            preferences.UseOnlineStorage = chkUseOnlineStorage.IsChecked.GetValueOrDefault(False)
            preferences.SyncOnOpen = chkSyncOnOpen.IsChecked.GetValueOrDefault(False)
            preferences.SyncAfterSave = chkSyncAfterSave.IsChecked.GetValueOrDefault(False)
            preferences.SyncOnClose = chkSyncOnClose.IsChecked.GetValueOrDefault(False)
            preferences.UseBackupStorage = chkUseBackupStorage.IsChecked.GetValueOrDefault(False)

            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                txtStatus.Text = "Der Profil-Schlüssel ist nicht verfügbar."
                Return
            End If

            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, _payload, errorMessage) Then
                txtStatus.Text = "Einstellungen konnten nicht gespeichert werden: " & errorMessage
                Return
            End If

            ' The vault ID is refreshed after saving, since the payload now matches what was
            ' written.
            UpdateFooterVaultId()
            txtStatus.Text = "URL-Tresor-Einstellungen gespeichert."
        Catch ex As Exception
            txtStatus.Text = "Einstellungen konnten nicht gespeichert werden: " & ex.Message
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Creates missing URL sections and then rewrites both URL file names on every load and save.
    ''' The password manager file names are preferred, with the online name falling back to the
    ''' local one. After that come the URL section's own names. For example, with no password
    ''' manager section, a local name of alpha.huv and a blank online name, both become alpha.huv.
    ''' </summary>
    Private Shared Sub EnsureUrlConfiguration(payload As ProfilePayload)
        If payload.Urls Is Nothing Then
            payload.Urls = New UrlSettingsPayload()
        End If

        If payload.UrlPreferences Is Nothing Then
            payload.UrlPreferences = New UrlPreferencesPayload()
        End If

        Dim localSource As String = String.Empty
        Dim onlineSource As String = String.Empty

        If payload.PasswordManager IsNot Nothing Then
            localSource = If(payload.PasswordManager.LocalFileName, String.Empty)
            onlineSource = If(payload.PasswordManager.OnlineFileName, String.Empty)

            If String.IsNullOrWhiteSpace(onlineSource) Then
                onlineSource = localSource
            End If
        End If

        If String.IsNullOrWhiteSpace(localSource) Then
            localSource = payload.Urls.LocalFileName
        End If

        If String.IsNullOrWhiteSpace(onlineSource) Then
            onlineSource = If(String.IsNullOrWhiteSpace(payload.Urls.OnlineFileName), localSource, payload.Urls.OnlineFileName)
        End If

        payload.Urls.LocalFileName = DeriveUrlFileName(localSource, payload.ProfileName)
        payload.Urls.OnlineFileName = DeriveUrlFileName(onlineSource, payload.ProfileName)
    End Sub

    ''' <summary>
    ''' Strips the directory and extension, so " D:\x\Tresor.dat " becomes Tresor.huv. A blank
    ''' result falls back to the profile name and then to UrlVault. Exceptions from the Path methods
    ''' are swallowed, so that fallback still applies.
    ''' </summary>
    Private Shared Function DeriveUrlFileName(sourceFileName As String, profileName As String) As String
        Dim baseName As String = String.Empty

        Try
            baseName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileName(If(sourceFileName, String.Empty).Trim()))
        Catch
        End Try

        If String.IsNullOrWhiteSpace(baseName) Then
            Try
                baseName = System.IO.Path.GetFileNameWithoutExtension(If(profileName, String.Empty).Trim())
            Catch
            End Try
        End If

        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "UrlVault"
        End If

        Return baseName & ".huv"
    End Function

    ''' <summary>
    ''' Returns String.Empty for blank input, for a base name containing any character that
    ''' Path.GetInvalidFileNameChars lists, or for an exception. Otherwise it returns the base name
    ''' with .huv.
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String
        Try
            Dim baseName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileName(If(value, String.Empty).Trim()))

            If String.IsNullOrWhiteSpace(baseName) Then
                Return String.Empty
            End If

            For Each invalidCharacter In System.IO.Path.GetInvalidFileNameChars()
                If baseName.Contains(invalidCharacter) Then
                    Return String.Empty
                End If
            Next

            Return baseName & ".huv"
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Items are matched by their Tag parsed as an integer, and items that are not ComboBoxItem are
    ''' ignored. With no match the first item is selected. With no items the selection is left as it
    ''' is.
    ''' </summary>
    Private Shared Sub SelectComboInteger(comboBox As ComboBox, value As Integer)
        For Each item In comboBox.Items
            Dim comboItem = TryCast(item, ComboBoxItem)
            Dim itemValue As Integer

            If comboItem IsNot Nothing AndAlso comboItem.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(comboItem.Tag), itemValue) AndAlso itemValue = value Then
                comboBox.SelectedItem = comboItem
                Return
            End If
        Next

        If comboBox.Items.Count > 0 Then
            comboBox.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Reverses SelectComboInteger by reading the selected item's Tag as an integer, or returning
    ''' fallback when it cannot.
    ''' </summary>
    Private Shared Function GetSelectedComboInteger(comboBox As ComboBox, fallback As Integer) As Integer
        Dim comboItem = TryCast(comboBox.SelectedItem, ComboBoxItem)
        Dim value As Integer

        If comboItem IsNot Nothing AndAlso comboItem.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(comboItem.Tag), value) Then
            Return value
        End If

        Return fallback
    End Function

    ''' <summary>
    ''' Bounds are inclusive, and an out-of-range value yields fallback rather than the nearest
    ''' bound. For example, ClampInteger(3, 5, 30, 10) returns 10.
    ''' </summary>
    Private Shared Function ClampInteger(value As Integer, minimum As Integer, maximum As Integer, fallback As Integer) As Integer
        If value < minimum OrElse value > maximum Then
            Return fallback
        End If

        Return value
    End Function

    ''' <summary>
    ''' Each call replaces the previous tooltip. A blank or missing vault ID shows a dash in both
    ''' the text and the tooltip.
    ''' </summary>
    Private Sub UpdateFooterVaultId()
        If txtFooterVaultId Is Nothing Then
            Return
        End If

        Dim vaultId As String = String.Empty

        If _payload IsNot Nothing AndAlso _payload.Urls IsNot Nothing Then
            vaultId = If(_payload.Urls.VaultId, String.Empty).Trim()
        End If

        txtFooterVaultId.Text = If(String.IsNullOrWhiteSpace(vaultId), "Tresor-ID: —", "Tresor-ID: " & vaultId)
        SetHeimdallToolTip(txtFooterVaultId, "Tresor-ID", If(String.IsNullOrWhiteSpace(vaultId), "Für den URL-Tresor ist noch keine Tresor-ID vorhanden.", "Eindeutige Kennung dieses URL-Tresors: " & vaultId))
    End Sub

    ''' <summary>
    ''' Tolerates Nothing so the Finally blocks can call it even when GetRootSecretCopy never ran or
    ''' threw. ZeroMemory overwrites the array in place.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer IsNot Nothing Then
            CryptographicOperations.ZeroMemory(buffer)
        End If
    End Sub

End Class
