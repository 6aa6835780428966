' Shows the logged-in profile's password manager preferences in toggles and seconds combo boxes
' and writes them back to the encrypted profile on save. Loading and saving both take the root
' secret from SessionManager, read the whole ProfilePayload through ProfileFileService and zero
' the secret buffer in Finally. Saving reads the payload from disk again, overwrites only its
' PasswordManagerPreferences and saves the whole payload, so the rest is written back as it was
' loaded. The constructor fills the combo boxes before it loads, so the loaded values can be
' selected. The _isApplyingSettings flag and UpdateDependentControls control how option changes
' affect the status line and the enabled state of dependent controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerSettingsView
    Inherits UserControl

    ''' <summary>
    ''' True only while ApplySettingsToUi sets controls from loaded data. The Checked, Unchecked and
    ''' SelectionChanged handlers fire during that time too, and this flag keeps them from showing
    ''' the "not yet saved" status.
    ''' </summary>
    Private _isApplyingSettings As Boolean
    ''' <summary>
    ''' The button that last opened help, or Nothing if the sender was not a Button; focus goes back
    ''' to it when the help slider closes.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Every help button handler goes through here with a help path relative to the help content.
    ''' The sender is stored before the slider opens.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        PasswordManagerSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub DeleteUndoHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/PasswordManager/LoeschenUndWiederherstellen.json")
    End Sub

    Private Sub ClipboardHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/PasswordManager/Zwischenablage.json")
    End Sub

    Private Sub SecurityHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/PasswordManager/SperrenUndSicherheit.json")
    End Sub

    Private Sub SyncBackupHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/PasswordManager/SynchronisierungUndSicherung.json")
    End Sub

    ''' <summary>
    ''' Does nothing if no button was recorded.
    ''' </summary>
    Private Sub PasswordManagerSettingsHelpSlider_Closed(sender As Object, e As System.EventArgs)
        If _lastHelpButton IsNot Nothing Then _lastHelpButton.Focus()
    End Sub

    ''' <summary>
    ''' Order matters: PopulateComboBoxes must run before LoadSettingsFromActiveProfile because
    ''' SelectComboValue only picks from existing items. Handlers are registered before loading, so
    ''' loading raises them, which is why ApplySettingsToUi sets _isApplyingSettings.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()
        PopulateComboBoxes()
        RegisterEventHandlers()
        LoadSettingsFromActiveProfile()
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(tglDeleteUndoEnabled, "Löschen rückgängig machen", "Bietet nach dem Löschen für kurze Zeit eine Möglichkeit zur Wiederherstellung an.")
        SetHeimdallToolTip(cmbDeleteUndoSeconds, "Dauer des Rückgängig-Fensters", "Legt fest, wie lange nach dem Löschen eine Wiederherstellung angeboten wird.")
        SetHeimdallToolTip(tglClipboardEraseEnabled, "Zwischenablage automatisch leeren", "Entfernt von Heimdall kopierte sensible Inhalte nach der festgelegten Zeit aus der Zwischenablage.")
        SetHeimdallToolTip(cmbClipboardEraseSeconds, "Zeit bis zum Löschen", "Legt fest, nach wie vielen Sekunden ein von Heimdall kopierter sensibler Inhalt aus der Zwischenablage entfernt wird.")
        SetHeimdallToolTip(tglUnloadVaultOnLeave, "Tresor beim Verlassen entladen", "Entfernt den geöffneten Tresor aus dem Arbeitsspeicher, wenn diese Ansicht verlassen wird.")
        SetHeimdallToolTip(tglHideSensitiveFieldsOnEntryChange, "Sensible Felder beim Eintragswechsel ausblenden", "Blendet bereits sichtbare sensible Felder wieder aus, sobald zu einem anderen Eintrag gewechselt wird.")
        SetHeimdallToolTip(tglUnloadVaultOnLogout, "Tresor beim Abmelden entladen", "Entfernt geladene Tresordaten aus dem Arbeitsspeicher, wenn das Profil abgemeldet wird.")
        SetHeimdallToolTip(tglUnloadVaultOnProfileChange, "Tresor beim Profilwechsel entladen", "Entfernt geladene Tresordaten, bevor zu einem anderen Profil gewechselt wird.")
        SetHeimdallToolTip(tglUseOnlineStorage, "Online-Speicher verwenden", "Erlaubt diesem Tresor die Synchronisierung mit dem in den allgemeinen Speichereinstellungen eingerichteten Online-Speicher.")
        SetHeimdallToolTip(tglSyncOnOpen, "Beim Öffnen synchronisieren", "Startet beim Öffnen des Tresors automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(tglSyncOnClose, "Beim Schließen synchronisieren", "Startet beim Schließen des Tresors automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(tglSyncAfterSave, "Nach Änderungen synchronisieren", "Startet nach dem Speichern von Änderungen automatisch eine Online-Synchronisierung.")
        SetHeimdallToolTip(tglUseBackupStorage, "Sicherungsspeicher verwenden", "Verwendet den in den allgemeinen Speichereinstellungen eingerichteten Sicherungsordner für zusätzliche Sicherungskopien.")
        SetHeimdallToolTip(btnSavePasswordManagerSettings, "Einstellungen speichern", "Speichert diese Einstellungen verschlüsselt im aktiven Profil.")
    End Sub

    ''' <summary>
    ''' Builds a title plus a wrapped body (at most 400 wide) as the tooltip. A missing style
    ''' resource leaves Style at Nothing, so the text shows with default styling. ShowOnDisabled
    ''' keeps tooltips working on the combos and sync toggles that UpdateDependentControls disables.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim content As New StackPanel()
        Dim titleText As New TextBlock() With {
            .Text = title
        }
        Dim bodyText As New TextBlock() With {
            .Text = text,
            .Margin = New System.Windows.Thickness(0, 6, 0, 0),
            .TextWrapping = System.Windows.TextWrapping.Wrap,
            .MaxWidth = 400
        }
        titleText.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyText.Style = TryCast(TryFindResource("TooltipText"), Style)
        content.Children.Add(titleText)
        content.Children.Add(bodyText)
        element.ToolTip = New ToolTip() With {.Content = content}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        ' Looked up by name, so the footer is skipped if the element is absent.
        Dim versionTextBlock = TryCast(FindName("txtFooterVersion"), TextBlock)
        If versionTextBlock Is Nothing Then Return

        Dim asm = System.Reflection.Assembly.GetEntryAssembly()
        ' GetEntryAssembly can return Nothing, for example when there is no managed entry point,
        ' so the executing assembly is used instead.
        If asm Is Nothing Then asm = System.Reflection.Assembly.GetExecutingAssembly()
        Dim version = asm.GetName().Version
        versionTextBlock.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
    End Sub

    Private Shared Function FormatDisplayVersion(version As System.Version) As String
        If version Is Nothing Then Return String.Empty
        Dim displayVersion = $"{version.Major}.{version.Minor}"
        If version.Build > 0 OrElse version.Revision > 0 Then
            displayVersion &= $".{Math.Max(0, version.Build)}"
        End If
        If version.Revision > 0 Then
            displayVersion &= $".{version.Revision}"
        End If
        Return displayVersion
    End Function

    ''' <summary>
    ''' ToggleButton raises Checked and Unchecked as separate events, so both are wired to the same
    ''' handler. tglUseOnlineStorage must be wired so the sync rows follow it.
    ''' </summary>
    Private Sub RegisterEventHandlers()
        AddHandler btnSavePasswordManagerSettings.Click, AddressOf SaveSettings_Click
        AddHandler tglDeleteUndoEnabled.Checked, AddressOf ToggleOptionChanged
        AddHandler tglDeleteUndoEnabled.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglClipboardEraseEnabled.Checked, AddressOf ToggleOptionChanged
        AddHandler tglClipboardEraseEnabled.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnLeave.Checked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnLeave.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglHideSensitiveFieldsOnEntryChange.Checked, AddressOf ToggleOptionChanged
        AddHandler tglHideSensitiveFieldsOnEntryChange.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnLogout.Checked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnLogout.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnProfileChange.Checked, AddressOf ToggleOptionChanged
        AddHandler tglUnloadVaultOnProfileChange.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglSyncOnOpen.Checked, AddressOf ToggleOptionChanged
        AddHandler tglSyncOnOpen.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglSyncOnClose.Checked, AddressOf ToggleOptionChanged
        AddHandler tglSyncOnClose.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglSyncAfterSave.Checked, AddressOf ToggleOptionChanged
        AddHandler tglSyncAfterSave.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglUseOnlineStorage.Checked, AddressOf ToggleOptionChanged
        AddHandler tglUseOnlineStorage.Unchecked, AddressOf ToggleOptionChanged
        AddHandler tglUseBackupStorage.Checked, AddressOf ToggleOptionChanged
        AddHandler tglUseBackupStorage.Unchecked, AddressOf ToggleOptionChanged
        AddHandler cmbDeleteUndoSeconds.SelectionChanged, AddressOf ComboOptionChanged
        AddHandler cmbClipboardEraseSeconds.SelectionChanged, AddressOf ComboOptionChanged
    End Sub

    Private Sub PopulateComboBoxes()
        ' Delete-undo offers 5 to 30 in steps of 1 (26 items). Clipboard offers 10 to 120 in steps
        ' of 5 (23 items). ApplySettingsToUi's Clamp and NormalizeClipboardSeconds map stored
        ' values into exactly these sets.
        PopulateSecondsCombo(cmbDeleteUndoSeconds, 5, 30, 1)
        PopulateSecondsCombo(cmbClipboardEraseSeconds, 10, 120, 5)
    End Sub

    ''' <summary>
    ''' Tag holds the Integer seconds that SelectComboValue and GetSelectedInteger read back;
    ''' Content is only display text. If minimum exceeds maximum, no items are added.
    ''' </summary>
    Private Sub PopulateSecondsCombo(comboBox As ComboBox, minimum As Integer, maximum As Integer, stepSize As Integer)
        comboBox.Items.Clear()
        For seconds = minimum To maximum Step stepSize
            comboBox.Items.Add(New ComboBoxItem() With {
                .Content = $"{seconds} Sekunden",
                .Tag = seconds
            })
        Next
    End Sub

    ''' <summary>
    ''' Every failure path disables the save button. It is enabled only after preferences were
    ''' loaded and applied.
    ''' </summary>
    Private Sub LoadSettingsFromActiveProfile()
        If Not SessionManager.IsLoggedIn Then
            btnSavePasswordManagerSettings.IsEnabled = False
            SetStatus("Kein aktives Profil geladen.", False)
            Return
        End If
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            btnSavePasswordManagerSettings.IsEnabled = False
            SetStatus("Das aktive Profil ist nicht vollständig verfügbar.", False)
            Return
        End If

        ' Declared outside Try so Finally can zero the secret; the early Returns inside Try still
        ' pass through Finally.
        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim loadError As String = Nothing
        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing Then
                btnSavePasswordManagerSettings.IsEnabled = False
                SetStatus("Der Profil-Schlüssel ist nicht verfügbar.", False)
                Return
            End If
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, loadError) Then
                btnSavePasswordManagerSettings.IsEnabled = False
                SetStatus($"Einstellungen konnten nicht geladen werden: {loadError}", False)
                Return
            End If

            ' A profile without this section gets a fresh default object. This in-memory change is
            ' not saved here.
            If payload.PasswordManagerPreferences Is Nothing Then payload.PasswordManagerPreferences = New PasswordManagerPreferencesPayload()
            ApplySettingsToUi(payload.PasswordManagerPreferences)
            btnSavePasswordManagerSettings.IsEnabled = True
            SetStatus("Passwortmanager-Einstellungen geladen.", True)
        Catch ex As System.Exception
            btnSavePasswordManagerSettings.IsEnabled = False
            SetStatus($"Einstellungen konnten nicht geladen werden: {ex.Message}", False)
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Try/Finally resets the flag even if setting a control throws, so later user changes are
    ''' still reported as unsaved.
    ''' </summary>
    Private Sub ApplySettingsToUi(settings As PasswordManagerPreferencesPayload)
        _isApplyingSettings = True
        Try
            tglDeleteUndoEnabled.IsChecked = settings.DeleteUndoEnabled
            ' The clamp maps values outside 5..30 to the nearest end, e.g. 45 becomes 30 and 2
            ' becomes 5. Because every whole number in that range is an item, the fallback of 10
            ' is not reached with the combo as populated.
            SelectComboValue(cmbDeleteUndoSeconds, Clamp(settings.DeleteUndoSeconds, 5, 30), 10)
            tglClipboardEraseEnabled.IsChecked = settings.ClipboardEraseEnabled
            SelectComboValue(cmbClipboardEraseSeconds, NormalizeClipboardSeconds(settings.ClipboardEraseSeconds), 30)
            tglUnloadVaultOnLeave.IsChecked = settings.UnloadVaultOnLeave
            tglHideSensitiveFieldsOnEntryChange.IsChecked = settings.HideSensitiveFieldsOnEntryChange
            tglUnloadVaultOnLogout.IsChecked = settings.UnloadVaultOnLogout
            tglUnloadVaultOnProfileChange.IsChecked = settings.UnloadVaultOnProfileChange
            tglSyncOnOpen.IsChecked = settings.SyncOnOpen
            tglSyncOnClose.IsChecked = settings.SyncOnClose
            tglSyncAfterSave.IsChecked = settings.SyncAfterSave
            tglUseOnlineStorage.IsChecked = settings.UseOnlineStorage
            tglUseBackupStorage.IsChecked = settings.UseBackupStorage
            ' Called explicitly because assigning IsChecked its current value raises no Checked or
            ' Unchecked event, so the dependent controls might otherwise not be updated.
            UpdateDependentControls()
        Finally
            _isApplyingSettings = False
        End Try
    End Sub

    ''' <summary>
    ''' Unlike loading, failures here leave the save button enabled so the user can retry.
    ''' </summary>
    Private Sub SaveSettings_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn Then
            SetStatus("Kein aktives Profil geladen.", False)
            Return
        End If
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            SetStatus("Das aktive Profil ist nicht vollständig verfügbar.", False)
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim persistError As String = Nothing
        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing Then
                SetStatus("Der Profil-Schlüssel ist nicht verfügbar.", False)
                Return
            End If
            ' The profile is read fresh instead of reusing the payload from loading, and only the
            ' preferences section is replaced before saving.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, persistError) Then
                SetStatus($"Das Profil konnte vor dem Speichern nicht geladen werden: {persistError}", False)
                Return
            End If

            If payload.PasswordManagerPreferences Is Nothing Then payload.PasswordManagerPreferences = New PasswordManagerPreferencesPayload()
            UpdatePayloadFromUi(payload.PasswordManagerPreferences)
            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, persistError) Then
                SetStatus($"Einstellungen konnten nicht gespeichert werden: {persistError}", False)
                Return
            End If
            SetStatus("Passwortmanager-Einstellungen gespeichert.", True)
        Catch ex As System.Exception
            SetStatus($"Speichern fehlgeschlagen: {ex.Message}", False)
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' IsChecked is a nullable Boolean; comparing with True turns an indeterminate (Nothing) state
    ''' into False. The combo fallbacks 10 and 30 apply only when no item is selected.
    ''' </summary>
    Private Sub UpdatePayloadFromUi(settings As PasswordManagerPreferencesPayload)
        settings.DeleteUndoEnabled = tglDeleteUndoEnabled.IsChecked = True
        settings.DeleteUndoSeconds = GetSelectedInteger(cmbDeleteUndoSeconds, 10)
        settings.ClipboardEraseEnabled = tglClipboardEraseEnabled.IsChecked = True
        settings.ClipboardEraseSeconds = GetSelectedInteger(cmbClipboardEraseSeconds, 30)
        settings.UnloadVaultOnLeave = tglUnloadVaultOnLeave.IsChecked = True
        settings.HideSensitiveFieldsOnEntryChange = tglHideSensitiveFieldsOnEntryChange.IsChecked = True
        settings.UnloadVaultOnLogout = tglUnloadVaultOnLogout.IsChecked = True
        settings.UnloadVaultOnProfileChange = tglUnloadVaultOnProfileChange.IsChecked = True
        settings.SyncOnOpen = tglSyncOnOpen.IsChecked = True
        settings.SyncOnClose = tglSyncOnClose.IsChecked = True
        settings.SyncAfterSave = tglSyncAfterSave.IsChecked = True
        settings.UseOnlineStorage = tglUseOnlineStorage.IsChecked = True
        settings.UseBackupStorage = tglUseBackupStorage.IsChecked = True
    End Sub

    Private Sub ToggleOptionChanged(sender As Object, e As RoutedEventArgs)
        HandleOptionChanged()
    End Sub

    Private Sub ComboOptionChanged(sender As Object, e As SelectionChangedEventArgs)
        HandleOptionChanged()
    End Sub

    ''' <summary>
    ''' UpdateDependentControls runs on every change, including during loading; only the status
    ''' message is suppressed while settings are being applied.
    ''' </summary>
    Private Sub HandleOptionChanged()
        UpdateDependentControls()
        If Not _isApplyingSettings Then SetStatus("Änderungen noch nicht gespeichert.", False)
    End Sub

    ''' <summary>
    ''' Each seconds combo is enabled only while its toggle is on, and the three sync rows only
    ''' while online storage is on. UpdatePayloadFromUi still saves the values of disabled controls.
    ''' </summary>
    Private Sub UpdateDependentControls()
        cmbDeleteUndoSeconds.IsEnabled = tglDeleteUndoEnabled.IsChecked = True
        cmbClipboardEraseSeconds.IsEnabled = tglClipboardEraseEnabled.IsChecked = True
        Dim useOnlineStorage As Boolean = tglUseOnlineStorage.IsChecked = True
        SetPreferenceRowEnabled(brdSyncOnOpenOption, tglSyncOnOpen, useOnlineStorage)
        SetPreferenceRowEnabled(brdSyncOnCloseOption, tglSyncOnClose, useOnlineStorage)
        SetPreferenceRowEnabled(brdSyncAfterSaveOption, tglSyncAfterSave, useOnlineStorage)
    End Sub

    ''' <summary>
    ''' Either control may be Nothing; only the present one is changed.
    ''' </summary>
    Private Sub SetPreferenceRowEnabled(row As Border, toggle As Primitives.ToggleButton, enabled As Boolean)
        If row IsNot Nothing Then row.IsEnabled = enabled
        If toggle IsNot Nothing Then toggle.IsEnabled = enabled
    End Sub

    ''' <summary>
    ''' Tries the exact value first, then the fallback, then the first item; an empty combo is left
    ''' without a selection.
    ''' </summary>
    Private Sub SelectComboValue(comboBox As ComboBox, value As Integer, fallback As Integer)
        For Each entry As Object In comboBox.Items
            Dim item = TryCast(entry, ComboBoxItem)
            If item IsNot Nothing AndAlso Convert.ToInt32(item.Tag) = value Then
                comboBox.SelectedItem = item
                Return
            End If
        Next

        For Each entry As Object In comboBox.Items
            Dim item = TryCast(entry, ComboBoxItem)
            If item IsNot Nothing AndAlso Convert.ToInt32(item.Tag) = fallback Then
                comboBox.SelectedItem = item
                Return
            End If
        Next

        If comboBox.Items.Count > 0 Then comboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns the fallback when nothing is selected or the item has no Tag.
    ''' </summary>
    Private Function GetSelectedInteger(comboBox As ComboBox, fallback As Integer) As Integer
        Dim item = TryCast(comboBox.SelectedItem, ComboBoxItem)
        If item Is Nothing OrElse item.Tag Is Nothing Then Return fallback
        Return Convert.ToInt32(item.Tag)
    End Function

    ''' <summary>
    ''' Clamps to 10..120 and rounds to the nearest multiple of 5, so the result always matches an
    ''' item. For example, 37 gives 7.4, rounded to 7, so 35; 38 gives 7.6, rounded to 8, so 40; 200
    ''' gives 120.
    ''' </summary>
    Private Function NormalizeClipboardSeconds(value As Integer) As Integer
        Return CInt(Math.Round(Clamp(value, 10, 120) / 5.0, MidpointRounding.AwayFromZero)) * 5
    End Function

    ''' <summary>
    ''' With minimum above maximum the result is maximum.
    ''' </summary>
    Private Function Clamp(value As Integer, minimum As Integer, maximum As Integer) As Integer
        Return Math.Min(maximum, Math.Max(minimum, value))
    End Function

    ''' <summary>
    ''' isReady picks the accent brush. If the resource is missing, the previous background stays
    ''' while the text still changes.
    ''' </summary>
    Private Sub SetStatus(message As String, isReady As Boolean)
        txtPasswordManagerSettingsStatus.Text = message
        Dim resourceKey = If(isReady, "BrushStartZoneAccentReady", "BrushStartZoneAccentNotReady")
        Dim brush = TryCast(TryFindResource(resourceKey), Brush)
        If brush IsNot Nothing Then brdSaveAccent.Background = brush
    End Sub

    ''' <summary>
    ''' Overwrites the buffer in place with zeros. Nothing is skipped because the secret stays
    ''' Nothing when GetRootSecretCopy returned Nothing or threw.
    ''' </summary>
    Private Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then Return
        System.Security.Cryptography.CryptographicOperations.ZeroMemory(buffer)
    End Sub

End Class
