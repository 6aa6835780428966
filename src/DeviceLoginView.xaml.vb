' WPF user control that manages the device login of the active profile on this computer: a slot in
' the profile file plus a local key file that let the profile be opened without its password.
' RefreshViewState is the central reload. It reads the enabled slot from the profile envelope into
' _currentSlot, probes each local key file into the bound list, and then updates the validity,
' inactivity, auto-login, PIN and summary panels from that state. Form edits stay in the controls
' until the create/save button writes them into a freshly loaded envelope. PIN operations and
' removals act on the files directly and then reload. Most methods read _currentSlot,
' _currentProfileId, _currentDeviceKeyCanLogin and _expertModeEnabled, so the slot must be loaded
' before the key files are probed.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Dialogs

Partial Public Class DeviceLoginView
    Inherits UserControl

    ''' <summary>
    ''' Slot type string. Slots are matched against it case-insensitively, and it is passed to
    ''' SlotPinService so PIN operations address device-login slots.
    ''' </summary>
    Private Const SlotTypeDeviceLogin As String = "DeviceLogin"
    ''' <summary>
    ''' Inclusive day range for the inactivity lock. SetKeepaliveDays, AdjustKeepaliveDays and
    ''' NormalizeKeepaliveDays clamp values outside it, and TryGetKeepaliveDays rejects them. The
    ''' default replaces unparsable text and, in SetKeepaliveDays, stored values below the minimum
    ''' such as 0.
    ''' </summary>
    Private Const KeepaliveMinDays As Integer = 1
    Private Const KeepaliveMaxDays As Integer = 365
    Private Const KeepaliveDefaultDays As Integer = 30

    ''' <summary>
    ''' Enabled, non-revoked device-login slot of the active profile as last read from disk. It is
    ''' Nothing when logged out, when the profile has no such slot, or when loading failed. Most
    ''' enable/disable decisions in the view depend on it.
    ''' </summary>
    Private _currentSlot As MasterKeySlot = Nothing
    ''' <summary>
    ''' Profile ID from the loaded envelope, used to decide which probed key files belong to the
    ''' active profile. A blank value means the ID is unknown, and LoadLocalDeviceLogins then
    ''' accepts any profile ID for the match.
    ''' </summary>
    Private _currentProfileId As String = Nothing
    ''' <summary>
    ''' Backing collection for the key file list. It is cleared and refilled on each
    ''' LoadLocalDeviceLogins call, so rows never outlive a reload.
    ''' </summary>
    Private ReadOnly _localDeviceLogins As New System.Collections.ObjectModel.ObservableCollection(Of LocalDeviceLoginListItem)()
    ''' <summary>
    ''' Backing field of ExpertModeEnabled. When set, more list entries may be removed.
    ''' </summary>
    Private _expertModeEnabled As Boolean
    ''' <summary>
    ''' Set while code changes chkAutoLogin, so AutoLoginChanged ignores those programmatic changes
    ''' instead of writing them to local settings.
    ''' </summary>
    Private _isUpdatingAutoLoginUi As Boolean
    ''' <summary>
    ''' True only when a probed key file matches the current slot's KeyId and is valid, linked and
    ''' able to log in. LoadLocalDeviceLogins computes it, and IsCurrentDeviceEligibleForAutoLogin
    ''' reads it as its final test.
    ''' </summary>
    Private _currentDeviceKeyCanLogin As Boolean

    ''' <summary>
    ''' Help button that opened the help panel, so focus can return to it when the panel closes. It
    ''' is Nothing when the sender was not a Button.
    ''' </summary>
    Private _lastHelpButton As Button
    ''' <summary>
    ''' Shared by all help buttons. It remembers the sender and opens the help panel with a path
    ''' relative to the help content.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        DeviceLoginHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub DeviceAccessHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/GeraetezugangUndLokalerSchluessel.json")
    End Sub

    Private Sub StoredDeviceAccessHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/GespeicherteGeraetezugaenge.json")
    End Sub

    Private Sub ValidityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/Gueltigkeit.json")
    End Sub

    Private Sub TimeSourceHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/Zeitquelle.json")
    End Sub

    Private Sub InactivityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/Inaktivitaetssperre.json")
    End Sub

    Private Sub AutoLoginHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/AutomatischeAnmeldung.json")
    End Sub

    Private Sub PinHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "DeviceLogin/PinSchutz.json")
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the help button that opened the panel, so keyboard users stay at
    ''' their place in the form.
    ''' </summary>
    Private Sub DeviceLoginHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The setter reloads the key file list only when the value actually changes and the control is
    ''' loaded; before loading, the Loaded handler builds the list anyway. The reload is needed
    ''' because each row's removability and hint text depend on expert mode.
    ''' </summary>
    Public Property ExpertModeEnabled As Boolean
        Get
            Return _expertModeEnabled
        End Get
        Set(value As Boolean)
            If _expertModeEnabled <> value Then
                _expertModeEnabled = value
                If IsLoaded Then
                    LoadLocalDeviceLogins()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Attaches title-and-text tooltips to the form controls. The 1 to 365 days stated for the day
    ''' field match KeepaliveMinDays and KeepaliveMaxDays.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnRefresh,
            "Status aktualisieren",
            "Prüft die Anmeldung des aktiven Profils und die auf diesem Computer gespeicherten Gerätezugänge erneut.")

        SetHeimdallToolTip(itemsLocalDeviceLogins,
            "Gespeicherte Gerätezugänge",
            "Zeigt lokale Gerätezugänge und ihre Zuordnung zu Profilen. Nicht mehr zugeordnete Einträge können bereinigt werden.")

        SetHeimdallToolTip(txtDeviceLabel,
            "Name oder Beschreibung",
            "Vergib einen gut erkennbaren Namen für die Anmeldung dieses Profils auf diesem Computer.")

        SetHeimdallToolTip(rbValidityUnlimited,
            "Unbegrenzt gültig",
            "Die Anmeldung auf diesem Computer besitzt kein festes Ablaufdatum.")

        SetHeimdallToolTip(rbValidityDateRange,
            "Gültigkeitszeitraum festlegen",
            "Die Anmeldung auf diesem Computer kann nur innerhalb des festgelegten Zeitraums verwendet werden.")

        SetHeimdallToolTip(dpValidFrom,
            "Gültig ab",
            "Optionaler erster Tag, an dem die Geräteanmeldung verwendet werden darf.")

        SetHeimdallToolTip(dpValidUntil,
            "Gültig bis",
            "Optionaler letzter Tag, an dem die Geräteanmeldung verwendet werden darf.")

        SetHeimdallToolTip(rbTimeSystemClock,
            "Computerzeit",
            "Prüft den Gültigkeitszeitraum anhand der Uhrzeit dieses Computers. Dafür ist keine Internetverbindung erforderlich.")

        SetHeimdallToolTip(rbTimeInternetRequired,
            "Internetzeit",
            "Verwendet für die Gültigkeitsprüfung eine Zeitreferenz aus dem Internet. Dafür wird bei der Prüfung eine Internetverbindung benötigt.")

        SetHeimdallToolTip(chkKeepaliveEnabled,
            "Sperre bei längerer Nichtbenutzung",
            "Sperrt die Geräteanmeldung, wenn sie länger als die festgelegte Anzahl Tage nicht erfolgreich verwendet wurde.")

        SetHeimdallToolTip(btnKeepaliveMinus,
            "Dauer verkürzen",
            "Verringert die erlaubte Zeit ohne erfolgreiche Nutzung um einen Tag.")

        SetHeimdallToolTip(txtKeepaliveDays,
            "Tage bis zur Sperre",
            "Legt fest, nach wie vielen Tagen ohne erfolgreiche Nutzung die Geräteanmeldung gesperrt wird. Zulässig sind 1 bis 365 Tage.")

        SetHeimdallToolTip(btnKeepalivePlus,
            "Dauer verlängern",
            "Erhöht die erlaubte Zeit ohne erfolgreiche Nutzung um einen Tag.")

        SetHeimdallToolTip(chkAutoLogin,
            "Automatische Anmeldung",
            "Öffnet dieses Profil auf diesem Computer automatisch, wenn der lokale Gerätezugang vorhanden und gültig ist.")

        SetHeimdallToolTip(btnCreateDeviceLogin,
            "Anmeldung aktivieren oder speichern",
            "Richtet die Anmeldung dieses Profils auf diesem Computer ein oder speichert geänderte Einstellungen.")

        SetHeimdallToolTip(btnRemoveDeviceLogin,
            "Anmeldung entfernen",
            "Entfernt die lokale Geräteanmeldung und ihre Verknüpfung aus dem aktiven Profil. Das Profil selbst bleibt erhalten.")
    End Sub

    ''' <summary>
    ''' Builds a two-part tooltip: a title block and a wrapped text block capped at 400 units wide,
    ''' both styled from resources.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        ' Skips controls that are absent, so one missing element does not stop the remaining
        ' tooltips.
        If element Is Nothing Then
            Return
        End If

        Dim tooltipContent As New StackPanel()

        Dim titleBlock As New TextBlock() With {
            .Text = title
        }

        Dim textBlock As New TextBlock() With {
            .Text = text,
            .Margin = New System.Windows.Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 400
        }

        ' TryFindResource returns Nothing for a missing key, so an absent style leaves default
        ' text styling instead of throwing.
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        tooltipContent.Children.Add(titleBlock)
        tooltipContent.Children.Add(textBlock)

        element.ToolTip = New ToolTip() With {
            .Content = tooltipContent
        }
        ' Lets the tooltip appear on disabled controls too, such as the remove button when no
        ' device login exists, so the user still learns what the control does.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Components are created first. The PIN combobox is then set to its first entry (no protection
    ''' level chosen) before tooltips and footer version are filled.
    ''' </summary>
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        cmbPinProtection.SelectedIndex = 0
        ConfigureToolTips()
        UpdateFooterVersion()
    End Sub

    ''' <summary>
    ''' Writes the application version into the footer text block when the layout contains one;
    ''' otherwise FindName returns Nothing and the method exits.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim versionText = TryCast(FindName("txtFooterVersion"), TextBlock)
        If versionText Is Nothing Then
            Return
        End If

        ' GetEntryAssembly can return Nothing, for example without a managed entry point, so the
        ' assembly containing this code is used instead.
        Dim assembly = Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then
            assembly = Reflection.Assembly.GetExecutingAssembly()
        End If
        Dim version = assembly.GetName().Version
        versionText.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then
            Return String.Empty
        End If

        Dim value = version.Major.ToString() & "." & version.Minor.ToString()
        If version.Build > 0 OrElse version.Revision > 0 Then
            ' Version reports -1 for an unset build, so Math.Max keeps a negative component out of
            ' the text.
            value &= "." & Math.Max(0, version.Build).ToString()
        End If
        If version.Revision > 0 Then
            value &= "." & version.Revision.ToString()
        End If

        Return value
    End Function

    ''' <summary>
    ''' Loaded can fire again when the control is re-added to a visual tree. The ItemsSource is
    ''' assigned only once, but the whole state is reloaded on every load.
    ''' </summary>
    Private Sub DeviceLoginView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If itemsLocalDeviceLogins.ItemsSource Is Nothing Then
            itemsLocalDeviceLogins.ItemsSource = _localDeviceLogins
        End If
        RefreshViewState()
    End Sub

    ''' <summary>
    ''' Order matters here. LoadCurrentSlot fills _currentSlot and _currentProfileId.
    ''' LoadLocalDeviceLogins then compares each probed key file against them and sets
    ''' _currentDeviceKeyCanLogin. Only after that can the auto-login, PIN and summary panels be
    ''' computed correctly.
    ''' </summary>
    Private Sub RefreshViewState()
        ' Cleared first, so in the logged-out branch no key file is marked as belonging to the
        ' current profile and auto-login reports as unavailable.
        _currentSlot = Nothing
        _currentProfileId = Nothing

        ' Without a session the key file list is still probed, so leftover entries on this
        ' computer can be inspected and cleaned up.
        If Not SessionManager.IsLoggedIn Then
            txtProfileName.Text = "Kein Profil angemeldet"
            txtDeviceStatus.Text = "Die Anmeldung auf diesem Computer kann nur mit einem angemeldeten Profil verwaltet werden."
            LoadLocalDeviceLogins()
            SetStatus("Kein Profil angemeldet. Gespeicherte Gerätezugänge wurden geprüft.")

            UpdateValidityUI()
            UpdateKeepaliveUI()
            UpdateAutoLoginUi()
            UpdatePinEditor(Nothing)
            UpdateStartZoneState()
            UpdateSummary()
            Return
        End If

        ' Logged-in path. It runs the same UI updaters as the logged-out branch, but with the
        ' loaded slot.
        txtProfileName.Text = SessionManager.CurrentProfile.UserName
        LoadCurrentSlot()
        LoadLocalDeviceLogins()

        UpdateValidityUI()
        UpdateKeepaliveUI()
        UpdateAutoLoginUi()
        UpdatePinEditor(_currentSlot)
        UpdateStartZoneState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Reads the profile envelope from disk and picks the device-login slot. When no slot is found,
    ''' only the status and the name are written; the validity, time and inactivity controls keep
    ''' whatever they showed before.
    ''' </summary>
    Private Sub LoadCurrentSlot()
        _currentSlot = Nothing
        _currentProfileId = Nothing

        ' A session without a profile path cannot be read, so the slot stays Nothing and
        ' everything that depends on it stays disabled.
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            txtDeviceStatus.Text = "Das aktive Profil ist nicht vollständig verfügbar."
            Return
        End If

        Try
            Dim env = ProfileFileService.LoadEnvelope(SessionManager.CurrentProfilePath)

            If env IsNot Nothing Then
                _currentProfileId = env.ProfileId

                If env.DeviceLoginSlots IsNot Nothing Then
                    ' FirstOrDefault takes the first match, so if several enabled device-login
                    ' slots exist, only the earliest in the list is managed here. Disabled or
                    ' revoked slots count as absent.
                    _currentSlot = env.DeviceLoginSlots.FirstOrDefault(
                        Function(s)
                            Return s IsNot Nothing AndAlso s.Enabled AndAlso Not s.Revoked AndAlso
                                   String.Equals(s.SlotType, SlotTypeDeviceLogin, StringComparison.OrdinalIgnoreCase)
                        End Function)
                End If
            End If

            If _currentSlot IsNot Nothing Then
                txtDeviceStatus.Text = "Anmeldung auf diesem Computer ist aktiviert."
                ' A blank stored label is shown as the default name. This matches GetDeviceLabel's
                ' fallback, so an unchanged form compares equal in
                ' HasPendingDeviceSettingsChanges.
                txtDeviceLabel.Text = If(String.IsNullOrWhiteSpace(_currentSlot.Label), "Geräte-Login", _currentSlot.Label)
                ApplySlotToUi(_currentSlot)
            Else
                txtDeviceStatus.Text = "Nicht aktiviert."
                txtDeviceLabel.Text = "Geräte-Login"
            End If

        Catch ex As Exception
            ' Any load failure leaves _currentSlot as Nothing and shows the exception message in
            ' the status area instead of propagating it.
            txtDeviceStatus.Text = "Status konnte nicht geladen werden: " & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the key file list from the files found on this computer and recomputes
    ''' _currentDeviceKeyCanLogin. It must run after LoadCurrentSlot, because both the match test
    ''' and CreateLocalDeviceLoginListItem read _currentSlot and _currentProfileId.
    ''' </summary>
    Private Sub LoadLocalDeviceLogins()
        If itemsLocalDeviceLogins Is Nothing Then
            Return
        End If

        _localDeviceLogins.Clear()
        ' Reset before probing, so a key file that disappeared since the last reload no longer
        ' counts as able to log in.
        _currentDeviceKeyCanLogin = False

        Try
            For Each deviceKeyFilePath In AuthenticationService.FindDeviceKeyFiles()
                Dim probe = AuthenticationService.ProbeDeviceKey(deviceKeyFilePath)
                ' The current slot's key counts only if the probe is valid, linked and able to log
                ' in, and has the same KeyId (ordinal comparison). The profile ID must also match
                ' unless it is unknown. Example: a probe with the right KeyId but a different
                ' profile ID leaves the flag False.
                If probe IsNot Nothing AndAlso _currentSlot IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(_currentSlot.KeyId) AndAlso
                   probe.IsKeyFileValid AndAlso probe.IsLinkedToProfile AndAlso probe.CanLogin AndAlso
                   String.Equals(probe.KeyId, _currentSlot.KeyId, StringComparison.Ordinal) AndAlso
                   (String.IsNullOrWhiteSpace(_currentProfileId) OrElse
                    String.Equals(probe.ProfileId, _currentProfileId, StringComparison.Ordinal)) Then
                    _currentDeviceKeyCanLogin = True
                End If

                ' Every found file gets a row, including files whose probe returned Nothing, so
                ' unreadable entries stay visible and can be removed in expert mode.
                _localDeviceLogins.Add(CreateLocalDeviceLoginListItem(probe))
            Next
            If bdLocalDeviceLoginEmpty IsNot Nothing Then
                bdLocalDeviceLoginEmpty.Visibility = If(_localDeviceLogins.Count = 0,
                                                        Visibility.Visible,
                                                        Visibility.Collapsed)
            End If

            If txtLocalDeviceLoginSummary IsNot Nothing Then
                If _localDeviceLogins.Count = 0 Then
                    txtLocalDeviceLoginSummary.Text = "Keine gespeicherten Gerätezugänge vorhanden."
                Else
                    ' The three counts are not exclusive. A file can be linked and invalid at
                    ' once, and an invalid file is never counted as orphaned because isOrphaned
                    ' requires a valid key file. Their sum therefore need not equal the total
                    ' found.
                    Dim orphanedCount = 0
                    Dim linkedCount = 0
                    Dim invalidCount = 0

                    For Each item In _localDeviceLogins
                        If item.IsOrphaned Then
                            orphanedCount += 1
                        End If
                        If item.IsLinkedToProfile Then
                            linkedCount += 1
                        End If
                        If Not item.IsKeyFileValid Then
                            invalidCount += 1
                        End If
                    Next

                    txtLocalDeviceLoginSummary.Text =
                        $"Gefunden: {_localDeviceLogins.Count} · Mit Profil verbunden: {linkedCount} · Nicht zugeordnet: {orphanedCount} · Fehler: {invalidCount}"
                End If
            End If

        Catch ex As Exception
            ' A failure during probing leaves the list filled as far as it got and reports the
            ' exception message in the summary text.
            If txtLocalDeviceLoginSummary IsNot Nothing Then
                txtLocalDeviceLoginSummary.Text =
                    "Gespeicherte Gerätezugänge konnten nicht vollständig geprüft werden: " & ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns one probe result into a list row and decides whether the row may be removed. Valid
    ''' orphaned files are removable. In expert mode, files linked to another profile (the profile
    ''' slot is then removed too) and invalid files are removable as well. Files of the active
    ''' profile are never removed from this list; the main form's remove button handles them.
    ''' </summary>
    Private Function CreateLocalDeviceLoginListItem(probe As DeviceKeyProbeResult) As LocalDeviceLoginListItem
        ' A missing probe yields an error row that only expert mode may remove. The row carries no
        ' file path, so btnRemoveListedDeviceKey_Click rejects it.
        If probe Is Nothing Then
            Return New LocalDeviceLoginListItem() With {
                .Title = "Unbekannter Gerätezugang",
                .ProfileText = "Profil: nicht bestimmbar",
                .KeyText = "Interne Kennung: nicht lesbar",
                .StatusText = "Der gespeicherte Gerätezugang konnte nicht geprüft werden.",
                .KeepAliveText = String.Empty,
                .StateBadgeText = "FEHLER",
                .ActionHintText = "Dieser Eintrag kann nur im Expertenmodus entfernt werden.",
                .RemoveButtonText = "Lokalen Eintrag entfernen",
                .RemoveButtonVisibility = If(_expertModeEnabled, Visibility.Visible, Visibility.Collapsed),
                .CanRemove = _expertModeEnabled,
                .IsKeyFileValid = False
            }
        End If

        ' Needs both IDs. If either the current profile ID or the probe's ID is blank, the file is
        ' not treated as belonging to the active profile.
        Dim belongsToCurrent As Boolean = Not String.IsNullOrWhiteSpace(_currentProfileId) AndAlso
                                          Not String.IsNullOrWhiteSpace(probe.ProfileId) AndAlso
                                          String.Equals(_currentProfileId, probe.ProfileId, StringComparison.Ordinal)
        ' Only a readable key file can be declared orphaned. An unreadable one falls under the
        ' expert-only invalid case instead.
        Dim isOrphaned As Boolean = probe.IsKeyFileValid AndAlso probe.IsOrphaned
        ' Example: with expert mode on and a file linked to another profile, this is True, and
        ' removal also deletes that profile's slot. The same file linked to the active profile
        ' gives False.
        Dim canExpertRemoveLinked As Boolean = _expertModeEnabled AndAlso probe.IsLinkedToProfile AndAlso Not belongsToCurrent
        Dim canExpertRemoveInvalid As Boolean = _expertModeEnabled AndAlso Not probe.IsKeyFileValid
        ' These three cases are the only ones in which the remove button is shown and the click
        ' handler will act.
        Dim canRemove As Boolean = isOrphaned OrElse canExpertRemoveLinked OrElse canExpertRemoveInvalid
        Dim label As String = If(String.IsNullOrWhiteSpace(probe.Label), "Geräte-Login", probe.Label)
        Dim profileText As String
        ' Profile text precedence: linked profile, then profile file found but not linked, then
        ' known profile name, then known profile ID, and finally no assignment at all.
        If probe.IsLinkedToProfile Then
            profileText = "Profil: " & If(String.IsNullOrWhiteSpace(probe.ProfileName), "Unbekannt", probe.ProfileName)
        ElseIf probe.IsProfileFileFound Then
            profileText = "Profil: " & If(String.IsNullOrWhiteSpace(probe.ProfileName), "vorhanden", probe.ProfileName) &
                           " · Verknüpfung fehlt"
        ElseIf Not String.IsNullOrWhiteSpace(probe.ProfileName) Then
            profileText = "Profil: " & probe.ProfileName & " · nicht gefunden"
        ElseIf Not String.IsNullOrWhiteSpace(probe.ProfileId) Then
            profileText = "Profil: nicht gefunden"
        Else
            profileText = "Profil: nicht zugeordnet"
        End If

        Dim stateBadgeText As String
        ' Badge precedence: an invalid file always shows FEHLER, even if linked. A linked file
        ' shows GÜLTIG only when the probe reports it can log in.
        If Not probe.IsKeyFileValid Then
            stateBadgeText = "FEHLER"
        ElseIf probe.IsLinkedToProfile AndAlso probe.CanLogin Then
            stateBadgeText = "GÜLTIG"
        ElseIf probe.IsLinkedToProfile Then
            stateBadgeText = "ZUGEORDNET"
        Else
            stateBadgeText = "NICHT ZUGEORDNET"
        End If

        Dim actionHint As String
        Dim removeButtonText As String
        ' Hint and button text follow the same precedence as the removal decision, so the hint
        ' explains why the button is shown or hidden. The last branch covers an invalid file
        ' without expert mode, and a valid file that is neither linked nor orphaned.
        If isOrphaned Then
            actionHint = "Dieser lokale Gerätezugang ist keinem nutzbaren Profil mehr zugeordnet."
            removeButtonText = "Nicht zugeordneten Eintrag entfernen"
        ElseIf belongsToCurrent Then
            actionHint = "Dieser Gerätezugang gehört zum aktiven Profil und wird rechts verwaltet."
            removeButtonText = "Gerätezugang entfernen"
        ElseIf canExpertRemoveLinked Then
            actionHint = "Expertenmodus: Die Profilverknüpfung und die lokale Schlüsseldatei können entfernt werden."
            removeButtonText = "Gerätezugang entfernen"
        ElseIf probe.IsLinkedToProfile Then
            actionHint = "Geschützt: Zum Entfernen muss das zugehörige Profil geöffnet oder der Expertenmodus verwendet werden."
            removeButtonText = "Gerätezugang entfernen"
        ElseIf canExpertRemoveInvalid Then
            actionHint = "Expertenmodus: Dieser nicht prüfbare lokale Eintrag kann entfernt werden."
            removeButtonText = "Lokalen Eintrag entfernen"
        Else
            actionHint = "Der lokale Eintrag konnte nicht sicher geprüft werden und kann nur im Expertenmodus entfernt werden."
            removeButtonText = "Lokalen Eintrag entfernen"
        End If

        ' RemoveProfileSlotToo mirrors canExpertRemoveLinked. It tells the click handler to remove
        ' the other profile's slot along with the key file, not only the local file.
        Return New LocalDeviceLoginListItem() With {
            .DeviceKeyFilePath = probe.DeviceKeyFilePath,
            .ProfilePath = probe.ProfilePath,
            .ProfileId = probe.ProfileId,
            .KeyId = probe.KeyId,
            .Title = label,
            .ProfileText = profileText,
            .KeyText = "Interne Kennung: " & FormatKeyId(probe.KeyId),
            .StatusText = If(String.IsNullOrWhiteSpace(probe.StatusText), "Status nicht verfügbar", MakeFriendlyProbeText(probe.StatusText)),
            .KeepAliveText = If(String.IsNullOrWhiteSpace(probe.KeepAliveStatusText), String.Empty, MakeFriendlyProbeText(probe.KeepAliveStatusText)),
            .StateBadgeText = stateBadgeText,
            .ActionHintText = actionHint,
            .RemoveButtonText = removeButtonText,
            .RemoveButtonVisibility = If(canRemove, Visibility.Visible, Visibility.Collapsed),
            .CanRemove = canRemove,
            .IsKeyFileValid = probe.IsKeyFileValid,
            .IsProfileFileFound = probe.IsProfileFileFound,
            .IsLinkedToProfile = probe.IsLinkedToProfile,
            .IsOrphaned = isOrphaned,
            .BelongsToCurrentProfile = belongsToCurrent,
            .RemoveProfileSlotToo = canExpertRemoveLinked
        }
    End Function

    ''' <summary>
    ''' Replaces technical terms in probe texts with the wording this view uses. Order matters:
    ''' longer terms come first, otherwise "Geräte-Key-Datei" would be caught by "Geräte-Key" and
    ''' become "Gerätezugang-Datei". String.Replace here is ordinal and case-sensitive.
    ''' </summary>
    Private Shared Function MakeFriendlyProbeText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Return value.
            Replace("Geräte-Key-Datei", "Schlüsseldatei").
            Replace("Device-Key-Datei", "Schlüsseldatei").
            Replace("Geräte-Key", "Gerätezugang").
            Replace("Device-Key", "Gerätezugang").
            Replace("Keepalive", "Inaktivitätssperre").
            Replace("LastSeen", "Zuletzt verwendet").
            Replace("KeyId", "interne Kennung").
            Replace("Profilslot", "Profilverknüpfung")
    End Function

    ''' <summary>
    ''' Formats a key ID for display: trims it, drops hyphens, then regroups the characters into
    ''' blocks of four joined by hyphens. Example: "ab12-cd34e" becomes "ab12cd34e" and is shown as
    ''' "ab12-cd34-e". A blank ID shows the not-readable text.
    ''' </summary>
    Private Function FormatKeyId(keyId As String) As String
        If String.IsNullOrWhiteSpace(keyId) Then
            Return "nicht lesbar"
        End If

        Dim normalized = keyId.Trim().Replace("-", String.Empty)
        Dim parts = New List(Of String)()

        For i = 0 To normalized.Length - 1 Step 4
            ' Math.Min shortens the last block when the length is not a multiple of four, keeping
            ' Substring within range.
            parts.Add(normalized.Substring(i, Math.Min(4, normalized.Length - i)))
        Next

        Return String.Join("-", parts)
    End Function

    ''' <summary>
    ''' The row's remove button is expected to carry its list item in Tag. The item itself is not
    ''' relied on: the key file is probed again and the removal rules recomputed. A state change
    ''' since the list was built, such as a new link or expert mode being switched off, therefore
    ''' blocks the action.
    ''' </summary>
    Private Sub btnRemoveListedDeviceKey_Click(sender As Object, e As RoutedEventArgs)
        Dim button = TryCast(sender, Button)
        Dim item = TryCast(button?.Tag, LocalDeviceLoginListItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.DeviceKeyFilePath) Then
            SetStatus("Der lokale Gerätezugang konnte nicht bestimmt werden.")
            Return
        End If

        Dim currentProbe = AuthenticationService.ProbeDeviceKey(item.DeviceKeyFilePath)
        Dim currentItem = CreateLocalDeviceLoginListItem(currentProbe)

        ' When the fresh probe no longer allows removal, the list is rebuilt so the stale row
        ' disappears or changes its button.
        If Not currentItem.CanRemove Then
            SetStatus("Der Gerätezugang ist inzwischen geschützt oder nicht eindeutig als nicht zugeordnet erkennbar.")
            LoadLocalDeviceLogins()
            Return
        End If

        ' Expert removal of another profile's link goes through that profile's file. All other
        ' removable cases delete only the local key file.
        If currentItem.RemoveProfileSlotToo Then
            RemoveLinkedDeviceLoginFromList(currentItem)
            Return
        End If

        RemoveLocalDeviceKeyFile(currentItem)
    End Sub

    ''' <summary>
    ''' After confirmation, deletes only the key file. Any auto-login entry that points at the same
    ''' profile path and key ID is cleared too, so auto-login is not left pointing at a key that no
    ''' longer exists.
    ''' </summary>
    Private Sub RemoveLocalDeviceKeyFile(item As LocalDeviceLoginListItem)
        If Not ConfirmDeviceLoginAction(
            "Nicht zugeordneten Gerätezugang entfernen",
            "Dieser lokale Gerätezugang ist keinem nutzbaren Profil mehr zugeordnet." & Environment.NewLine & Environment.NewLine &
            "Es wird ausschließlich die lokale Schlüsseldatei entfernt. Profile und verschlüsselte Daten bleiben unverändert.",
            "Lokalen Gerätezugang entfernen",
            isDestructive:=True) Then
            Return
        End If

        Dim errorMessage As String = Nothing
        If Not ProfileFileService.DeleteLocalDeviceKeyFile(item.DeviceKeyFilePath, errorMessage) Then
            SetStatus(If(String.IsNullOrWhiteSpace(errorMessage), "Der lokale Gerätezugang konnte nicht entfernt werden.", errorMessage))
            Return
        End If

        ' Orphaned or unreadable entries may lack a profile path or key ID. Then there is nothing
        ' to match, and the auto-login cleanup is skipped.
        If Not String.IsNullOrWhiteSpace(item.ProfilePath) AndAlso
           Not String.IsNullOrWhiteSpace(item.KeyId) Then
            LocalUiStateService.ClearDeviceAutoLoginIfMatches(item.ProfilePath, item.KeyId)
        End If

        SetStatus("Nicht zugeordneter Gerätezugang entfernt.")
        ' Only the list, auto-login and summary are refreshed. This path does not touch the active
        ' profile's slot, so a full RefreshViewState is not needed.
        LoadLocalDeviceLogins()
        UpdateAutoLoginUi()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Expert path for a key file linked to another profile. Expert mode is checked again here, and
    ''' both profile path and key ID are required. After confirmation the slot is removed from that
    ''' profile file together with the key file, using the same call and flag as
    ''' btnRemoveDeviceLogin_Click.
    ''' </summary>
    Private Sub RemoveLinkedDeviceLoginFromList(item As LocalDeviceLoginListItem)
        If Not _expertModeEnabled Then
            SetStatus("Für diesen Eintrag ist der Expertenmodus erforderlich.")
            Return
        End If

        If String.IsNullOrWhiteSpace(item.ProfilePath) OrElse String.IsNullOrWhiteSpace(item.KeyId) Then
            SetStatus("Die Profilverknüpfung ist unvollständig. Der Gerätezugang wurde nicht verändert.")
            Return
        End If

        If Not ConfirmDeviceLoginAction(
            "Expertenmodus – Geräte-Login entfernen",
            "Der Gerätezugang eines anderen Profils wird administrativ entfernt." & Environment.NewLine & Environment.NewLine &
            "Dabei werden die Verknüpfung im Profil und die lokale Schlüsseldatei entfernt. Dadurch wird kein Zugriff auf das Profil hergestellt." & Environment.NewLine & Environment.NewLine &
            "Falls dies der letzte funktionierende Anmeldeweg ist, kann das Profil danach unzugänglich sein.",
            "Gerätezugang des Profils entfernen",
            isDestructive:=True) Then
            Return
        End If

        Dim errorMessage As String = Nothing
        If Not ProfileFileService.RemoveDeviceLoginSlot(item.ProfilePath, item.KeyId, True, errorMessage) Then
            SetStatus(If(String.IsNullOrWhiteSpace(errorMessage), "Der Gerätezugang konnte nicht entfernt werden.", errorMessage))
            Return
        End If

        ' Clears auto-login only if it points to exactly this profile and key, leaving any other
        ' auto-login selection in place.
        LocalUiStateService.ClearDeviceAutoLoginIfMatches(item.ProfilePath, item.KeyId)
        SetStatus("Gerätezugang administrativ entfernt.")
        ' Full reload because a profile file changed; it also rebuilds the list.
        RefreshViewState()
    End Sub

    ''' <summary>
    ''' Copies a stored slot into the form controls. Dates are stored in UTC and shown as local
    ''' calendar days. GetValidUntilUtc stores the last tick of the chosen day, so
    ''' ToLocalTime().Date gives that same day back.
    ''' </summary>
    Private Sub ApplySlotToUi(slot As MasterKeySlot)

        If slot Is Nothing Then
            Return
        End If

        If slot.UnlimitedValidity Then
            rbValidityUnlimited.IsChecked = True
        Else
            rbValidityDateRange.IsChecked = True

            dpValidFrom.SelectedDate =
                If(slot.ValidFromUtc.HasValue,
                   slot.ValidFromUtc.Value.ToLocalTime().Date,
                   CType(Nothing, Date?))

            dpValidUntil.SelectedDate =
                If(slot.ValidUntilUtc.HasValue,
                   slot.ValidUntilUtc.Value.ToLocalTime().Date,
                   CType(Nothing, Date?))
        End If

        ' A missing mode is read as "Unlimited", which, like every value other than
        ' "InternetRequired", selects the computer clock. Example: Nothing becomes "Unlimited",
        ' falls to Case Else, and checks rbTimeSystemClock.
        Select Case If(slot.TimeValidationMode, "Unlimited")
            Case "InternetRequired"
                rbTimeInternetRequired.IsChecked = True
            Case Else
                rbTimeSystemClock.IsChecked = True
        End Select

        chkKeepaliveEnabled.IsChecked = slot.InactivityLockEnabled
        ' A stored 0 (lock off) is shown as the 30-day default, so re-enabling the checkbox starts
        ' from a usable value.
        SetKeepaliveDays(slot.MaxInactiveDays)
    End Sub

    ''' <summary>
    ''' Writes a day count into the box. Values below 1 become the default 30; anything else is
    ''' clamped to 1..365. Examples: 0 gives 30, 500 gives 365, 45 stays 45.
    ''' </summary>
    Private Sub SetKeepaliveDays(days As Integer)
        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        If days < KeepaliveMinDays Then
            days = KeepaliveDefaultDays
        End If

        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days))
        txtKeepaliveDays.Text = days.ToString()
    End Sub

    ''' <summary>
    ''' Handles user changes of the auto-login checkbox and writes them to local settings at once,
    ''' without any save button.
    ''' </summary>
    Private Sub AutoLoginChanged(sender As Object, e As RoutedEventArgs)

        ' Programmatic IsChecked changes made under this flag are ignored, so they are not saved
        ' back.
        If _isUpdatingAutoLoginUi Then
            Return
        End If

        Dim profilePath As String = SessionManager.CurrentProfilePath
        Dim keyId As String = If(_currentSlot Is Nothing, Nothing, _currentSlot.KeyId)

        ' Without a profile path and key ID there is nothing to store, so the checkbox is reset to
        ' the stored state.
        If String.IsNullOrWhiteSpace(profilePath) OrElse String.IsNullOrWhiteSpace(keyId) Then
            RestoreAutoLoginCheckbox()
            SetStatus("Die automatische Anmeldung konnte nicht geändert werden: Die Profilverknüpfung ist unvollständig.")
            Return
        End If

        If chkAutoLogin.IsChecked = True Then
            ' Turning auto-login on is refused unless the slot is currently usable and its key
            ' file was found able to log in. The box is unchecked under the guard flag, so this
            ' reset is not handled a second time.
            If Not IsCurrentDeviceEligibleForAutoLogin() Then
                _isUpdatingAutoLoginUi = True
                Try
                    chkAutoLogin.IsChecked = False
                Finally
                    _isUpdatingAutoLoginUi = False
                End Try

                SetStatus("Die automatische Anmeldung kann nur mit einem vorhandenen und gültigen Gerätezugang aktiviert werden.")
                UpdateAutoLoginUi()
                UpdateSummary()
                Return
            End If

            ' The info text states that this computer keeps one auto-login selection, so setting
            ' it here replaces any earlier choice.
            If LocalUiStateService.SetDeviceAutoLogin(profilePath, keyId) Then
                SetStatus("Automatische Anmeldung auf diesem Computer aktiviert.")
            Else
                RestoreAutoLoginCheckbox()
                SetStatus("Die automatische Anmeldung konnte nicht gespeichert werden.")
            End If
        Else
            ' Turning auto-login off only clears the setting when it matches this profile and key.
            ' A False result puts the checkbox back to what is stored.
            If LocalUiStateService.ClearDeviceAutoLoginIfMatches(profilePath, keyId) Then
                SetStatus("Automatische Anmeldung auf diesem Computer deaktiviert.")
            Else
                RestoreAutoLoginCheckbox()
                SetStatus("Die automatische Anmeldung konnte nicht entfernt werden.")
            End If
        End If

        UpdateAutoLoginUi()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Syncs the checkbox and its info text with the stored setting and current eligibility. It
    ''' sets the guard flag, so AutoLoginChanged does not save anything. It reads
    ''' _currentDeviceKeyCanLogin, so it must run after LoadLocalDeviceLogins.
    ''' </summary>
    Private Sub UpdateAutoLoginUi()

        If chkAutoLogin Is Nothing Then
            Return
        End If

        Dim currentDeviceIsAutoLogin As Boolean = IsCurrentDeviceAutoLogin()
        Dim deviceIsEligible As Boolean = IsCurrentDeviceEligibleForAutoLogin()

        _isUpdatingAutoLoginUi = True
        Try
            chkAutoLogin.IsChecked = currentDeviceIsAutoLogin
            ' Let an already active state be turned off even without a currently valid credential,
            ' otherwise Heimdall can trap the user with a stale or disabled auto-login entry.
            chkAutoLogin.IsEnabled = If(currentDeviceIsAutoLogin, True, deviceIsEligible)
        Finally
            _isUpdatingAutoLoginUi = False
        End Try

        ' Info text precedence: active auto-login, then eligible, then no slot at all, then slot
        ' present but not usable.
        If txtAutoLoginInfo IsNot Nothing Then
            If currentDeviceIsAutoLogin Then
                txtAutoLoginInfo.Text = "Dieser Gerätezugang wird auf diesem Computer für die automatische Anmeldung verwendet. Das Deaktivieren entfernt diese Einstellung sofort."
            ElseIf deviceIsEligible Then
                txtAutoLoginInfo.Text = "Auf diesem Computer kann nur ein Profilzugang für die automatische Anmeldung ausgewählt sein. Das Aktivieren ersetzt die bisherige Auswahl sofort."
            ElseIf _currentSlot Is Nothing Then
                txtAutoLoginInfo.Text = "Für dieses Profil ist noch keine Anmeldung auf diesem Computer eingerichtet. Die automatische Anmeldung ist deshalb nicht verfügbar."
            Else
                txtAutoLoginInfo.Text = "Der Gerätezugang ist nicht vollständig vorhanden oder nicht gültig und kann deshalb nicht für die automatische Anmeldung verwendet werden."
            End If
        End If

    End Sub

    ''' <summary>
    ''' Puts the checkbox back to the stored setting after a refused or failed change, under the
    ''' guard flag.
    ''' </summary>
    Private Sub RestoreAutoLoginCheckbox()

        If chkAutoLogin Is Nothing Then
            Return
        End If

        _isUpdatingAutoLoginUi = True
        Try
            chkAutoLogin.IsChecked = IsCurrentDeviceAutoLogin()
        Finally
            _isUpdatingAutoLoginUi = False
        End Try

    End Sub

    ''' <summary>
    ''' True only when a slot with a key ID exists and local settings name this profile path and key
    ''' ID for auto-login.
    ''' </summary>
    Private Function IsCurrentDeviceAutoLogin() As Boolean

        If _currentSlot Is Nothing OrElse
           String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) OrElse
           String.IsNullOrWhiteSpace(_currentSlot.KeyId) Then
            Return False
        End If

        Return LocalUiStateService.IsDeviceAutoLogin(SessionManager.CurrentProfilePath, _currentSlot.KeyId)

    End Function

    ''' <summary>
    ''' Applies the slot's rules against the current UTC time: not revoked, enabled, not before
    ''' ValidFrom, not after ValidUntil, and within the inactivity window. The last test requires
    ''' the matching key file found by LoadLocalDeviceLogins.
    ''' </summary>
    Private Function IsCurrentDeviceEligibleForAutoLogin() As Boolean

        If _currentSlot Is Nothing OrElse String.IsNullOrWhiteSpace(_currentSlot.KeyId) Then
            Return False
        End If

        If _currentSlot.Revoked OrElse Not _currentSlot.Enabled Then
            Return False
        End If

        Dim now As DateTime = DateTime.UtcNow

        ' ValidFromUtc counts whenever present, even with UnlimitedValidity set. ValidUntilUtc
        ' counts only without unlimited validity.
        If _currentSlot.ValidFromUtc.HasValue AndAlso now < _currentSlot.ValidFromUtc.Value Then
            Return False
        End If

        If Not _currentSlot.UnlimitedValidity AndAlso _currentSlot.ValidUntilUtc.HasValue AndAlso now > _currentSlot.ValidUntilUtc.Value Then
            Return False
        End If

        If _currentSlot.InactivityLockEnabled Then
            ' With the lock on, a missing last-use time or a non-positive day count makes the slot
            ' ineligible rather than unlimited.
            If Not _currentSlot.LastSeenUtc.HasValue OrElse _currentSlot.MaxInactiveDays <= 0 Then
                Return False
            End If

            ' Example: last use on 1 March at 10:00 UTC with 30 days allowed makes the slot
            ' ineligible once now passes 31 March 10:00 UTC.
            If now > _currentSlot.LastSeenUtc.Value.AddDays(_currentSlot.MaxInactiveDays) Then
                Return False
            End If
        End If

        Return _currentDeviceKeyCanLogin

    End Function

    ''' <summary>
    ''' Reflects only the stored setting, not whether the device is currently eligible.
    ''' </summary>
    Private Function GetAutoLoginSummary() As String

        If IsCurrentDeviceAutoLogin() Then
            Return "Aktiv auf diesem Computer"
        End If

        Return "Nicht aktiv"

    End Function

    ''' <summary>
    ''' Combobox selection handler. The null check skips calls that arrive before the description
    ''' text block is available.
    ''' </summary>
    Private Sub PinProtectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If txtPinProtection Is Nothing Then
            Return
        End If

        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' Describes the level chosen in the combobox by the item's Tag text, not its index. A missing
    ''' or untagged item falls to the generic prompt.
    ''' </summary>
    Private Sub UpdatePinDescription()
        Dim selectedItem = TryCast(cmbPinProtection.SelectedItem, ComboBoxItem)
        Dim mode = If(selectedItem Is Nothing, String.Empty, $"{selectedItem.Tag}")

        Select Case mode
            Case "Delay"
                txtPinProtection.Text = "Nach falscher PIN beträgt die Wartezeit 5, 15, 30 und danach jeweils 60 Sekunden."
            Case "TimedLock"
                txtPinProtection.Text = "Nach drei Fehlversuchen wird die Schlüsselanmeldung für 15 Minuten gesperrt."
            Case "ProfileLock"
                txtPinProtection.Text = "Nach drei falschen PIN-Eingaben bleibt die Schlüsselanmeldung gesperrt. Im angemeldeten Profil kannst du die PIN ändern oder deaktivieren."
            Case "Paranoia"
                txtPinProtection.Text = "Der Login-Slot wird vor der PIN-Abfrage entfernt. Nur die richtige PIN stellt ihn wieder her. Eine falsche PIN, Abbruch oder Ausschalten lassen ihn entfernt; das Profilpasswort ermöglicht weiterhin den Zugang."
            Case Else
                txtPinProtection.Text = "Wähle eine Schutzstufe. Zum Übernehmen die PIN einrichten oder ändern."
        End Select
    End Sub

    ''' <summary>
    ''' Enables the PIN section only for a logged-in, enabled, non-revoked slot and preselects its
    ''' active level. The combobox index is set from the SlotPinMode value, so item order must match
    ''' the enum values, with index 0 meaning no level chosen.
    ''' </summary>
    Private Sub UpdatePinEditor(slot As MasterKeySlot)
        If bdPinProtectionSection Is Nothing Then
            Return
        End If

        Dim isAvailable = SessionManager.IsLoggedIn AndAlso
                          slot IsNot Nothing AndAlso
                          slot.Enabled AndAlso
                          Not slot.Revoked

        bdPinProtectionSection.IsEnabled = isAvailable

        If Not isAvailable Then
            cmbPinProtection.SelectedIndex = 0
        ElseIf SlotPinService.HasPin(slot) Then
            cmbPinProtection.SelectedIndex = CInt(slot.PinProtection.Mode)
        Else
            cmbPinProtection.SelectedIndex = 0
        End If

        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' Status text for the current selection. Index 0 reports whether a PIN exists. The active
    ''' level reports active protection. Any other level explains what saving or setting up a PIN
    ''' will do.
    ''' </summary>
    Private Sub UpdatePinStatusForSelection()
        If txtPinStatus Is Nothing Then
            Return
        End If

        If bdPinProtectionSection Is Nothing OrElse Not bdPinProtectionSection.IsEnabled OrElse _currentSlot Is Nothing Then
            txtPinStatus.Text = "Für dieses Profil ist noch kein aktiver Geräte-Login eingerichtet."
            Return
        End If

        Dim selectedMode = cmbPinProtection.SelectedIndex
        Dim hasPin = SlotPinService.HasPin(_currentSlot)
        If selectedMode <= 0 Then
            txtPinStatus.Text = If(
                hasPin,
                "PIN-Schutz ist aktiv. Wähle eine Schutzstufe, um ihn zu ändern.",
                "Dieser Geräte-Login ist derzeit nicht mit einer PIN geschützt.")
        ElseIf hasPin AndAlso selectedMode = CInt(_currentSlot.PinProtection.Mode) Then
            txtPinStatus.Text = "PIN-Schutz ist für diesen Geräte-Login aktiv."
        Else
            txtPinStatus.Text = If(
                hasPin,
                "Die gewählte Schutzstufe wird beim Speichern nach Eingabe der bestehenden PIN übernommen.",
                "Die gewählte Schutzstufe ist noch nicht aktiv. Richte dafür eine PIN ein.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the level the user chose that is not yet active, or 0 when nothing is pending.
    ''' Examples: PIN active at level 2 with combobox on 2 gives 0; combobox on 3 gives 3; no PIN
    ''' with combobox on 1 gives 1.
    ''' </summary>
    Private Function GetPendingPinModeIndex() As Integer
        If _currentSlot Is Nothing OrElse cmbPinProtection Is Nothing Then
            Return 0
        End If

        Dim selectedMode = cmbPinProtection.SelectedIndex
        If selectedMode <= 0 Then
            Return 0
        End If

        If SlotPinService.HasPin(_currentSlot) AndAlso selectedMode = CInt(_currentSlot.PinProtection.Mode) Then
            Return 0
        End If

        Return selectedMode
    End Function

    ''' <summary>
    ''' Reselects a pending level after a reload. RefreshViewState calls UpdatePinEditor, which
    ''' resets the combobox to 0 when no PIN exists, so the user's choice would be lost before the
    ''' PIN is set up.
    ''' </summary>
    Private Sub RestorePendingPinMode(modeIndex As Integer)
        If modeIndex <= 0 OrElse cmbPinProtection Is Nothing OrElse bdPinProtectionSection Is Nothing OrElse
           Not bdPinProtectionSection.IsEnabled Then
            Return
        End If

        cmbPinProtection.SelectedIndex = modeIndex
        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' Create is enabled only without a PIN and with a level chosen. Change needs a PIN and a level
    ''' chosen. Disable needs only an existing PIN. The change button is relabeled when the chosen
    ''' level differs from the active one, because that path only switches the level.
    ''' </summary>
    Private Sub UpdatePinActions()
        Dim isAvailable = bdPinProtectionSection IsNot Nothing AndAlso
                          bdPinProtectionSection.IsEnabled AndAlso
                          _currentSlot IsNot Nothing
        Dim hasPin = isAvailable AndAlso SlotPinService.HasPin(_currentSlot)
        Dim hasSelectedMode = cmbPinProtection IsNot Nothing AndAlso cmbPinProtection.SelectedIndex > 0

        btnPinCreate.IsEnabled = isAvailable AndAlso Not hasPin AndAlso hasSelectedMode
        btnPinChange.IsEnabled = hasPin AndAlso hasSelectedMode
        btnPinChange.Content = If(
            hasPin AndAlso hasSelectedMode AndAlso cmbPinProtection.SelectedIndex <> CInt(_currentSlot.PinProtection.Mode),
            "Schutzstufe übernehmen",
            "PIN ändern")
        btnPinDisable.IsEnabled = hasPin
    End Sub

    ''' <summary>
    ''' Shared handler for the create, change and disable PIN buttons. The disable button is
    ''' recognized by its Tag "Disable".
    ''' </summary>
    Private Sub PinActionClick(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse _currentSlot Is Nothing Then
            UpdatePinEditor(Nothing)
            Return
        End If

        ' PIN operations end in RefreshViewState, which reloads the slot into the form and would
        ' discard unsaved settings. They are therefore blocked until those settings are saved.
        If HasPendingDeviceSettingsChanges() Then
            HeimdallDialogService.ShowWarning(
                "Änderungen zuerst speichern",
                "Speichere zuerst die geänderten Geräte-Login-Einstellungen. Danach kannst du den PIN-Schutz bearbeiten.",
                Nothing)
            Return
        End If

        Dim disableRequested = String.Equals(
            CStr(CType(sender, Button).Tag), "Disable", StringComparison.Ordinal)
        Dim hasPin = SlotPinService.HasPin(_currentSlot)
        ' Disabling keeps the current level, or Delay if the slot has no protection data.
        ' Otherwise the combobox index becomes the new SlotPinMode.
        Dim newMode = CType(If(disableRequested,
                               If(_currentSlot.PinProtection Is Nothing, CInt(SlotPinMode.Delay), CInt(_currentSlot.PinProtection.Mode)),
                               cmbPinProtection.SelectedIndex), SlotPinMode)
        ' When a PIN exists and only the level differs, the current PIN is requested and the level
        ' is changed without setting a new PIN.
        Dim modeChangeRequest = hasPin AndAlso Not disableRequested AndAlso newMode <> _currentSlot.PinProtection.Mode
        Dim title As String = If(disableRequested,
                                 "PIN deaktivieren",
                                 If(modeChangeRequest,
                                    "Schutzstufe ändern",
                                    If(hasPin, "PIN ändern", "PIN einrichten")))

        If modeChangeRequest Then
            ' Nothing means the user cancelled the prompt, so no change is made.
            Dim currentPin = PinEntryWindow.RequestModeChange()
            If currentPin Is Nothing Then
                Return
            End If

            Try
                SlotPinService.ChangeMode(
                    SessionManager.CurrentProfilePath, _currentSlot.SlotId, SlotTypeDeviceLogin, currentPin, newMode)
                RefreshViewState()
                HeimdallDialogService.ShowSuccess(
                    title,
                    "Die neue Schutzstufe ist aktiv. Deine PIN bleibt unverändert.",
                    Nothing,
                    0)
            Catch ex As Exception
                ' Reloaded on failure too, so the form reflects what is actually stored.
                RefreshViewState()
                HeimdallDialogService.ShowWarning(title, ex.Message, Nothing)
            Finally
                ' Drops the reference to the entered PIN once the call finishes, on success or
                ' failure.
                currentPin = Nothing
            End Try

            Return
        End If

        ' Asks for the PIN input for this action and passes whether the target level is Paranoia.
        ' Nothing means cancellation.
        Dim change = PinEntryWindow.RequestChange(title, disableRequested, newMode = SlotPinMode.Paranoia)
        If change Is Nothing Then
            Return
        End If

        Try
            ' Disabling uses the same Configure call with whatever the entry window returned and
            ' the unchanged level.
            SlotPinService.Configure(
                SessionManager.CurrentProfilePath, _currentSlot.SlotId, SlotTypeDeviceLogin, change.NewPin, newMode)
            RefreshViewState()
            HeimdallDialogService.ShowSuccess(
                title,
                If(disableRequested,
                   "Der PIN-Schutz wurde deaktiviert. Die Anmeldung ist wieder mit dem Geräte-Login allein möglich.",
                   "Der PIN-Schutz wurde gespeichert. Die nächste Anmeldung mit diesem Geräte-Login benötigt die PIN."),
                Nothing,
                0)
        Catch ex As System.Security.Cryptography.CryptographicException
            RefreshViewState()
            HeimdallDialogService.ShowWarning(
                title,
                "Die Schlüsseldaten passen nicht zur aktiven Sitzung oder wurden verändert. Bitte erneut anmelden.",
                Nothing)
        Catch ex As Exception
            RefreshViewState()
            HeimdallDialogService.ShowWarning(title, ex.Message, Nothing)
        Finally
            ' Drops the references to the entered values in every outcome.
            change.Credential = Nothing
            change.NewPin = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Compares the form with the loaded slot to detect unsaved edits, skipping fields hidden by
    ''' the current choice: dates and time source only count with a date range, the day count only
    ''' with the lock on. Example: a blank name box and a slot with a blank label both read as the
    ''' default name, so no change is reported.
    ''' </summary>
    Private Function HasPendingDeviceSettingsChanges() As Boolean

        If _currentSlot Is Nothing Then
            Return False
        End If

        Dim originalLabel As String = If(String.IsNullOrWhiteSpace(_currentSlot.Label), "Geräte-Login", _currentSlot.Label)
        If Not String.Equals(GetDeviceLabel(), originalLabel, StringComparison.Ordinal) Then
            Return True
        End If

        Dim unlimitedValidity As Boolean = CBool(rbValidityUnlimited.IsChecked)
        If unlimitedValidity <> _currentSlot.UnlimitedValidity Then
            Return True
        End If

        ' With unlimited validity, GetTimeValidationMode returns "Unlimited" and would differ from
        ' a stored mode such as "SystemClock". The time source check therefore sits inside this
        ' branch.
        If Not unlimitedValidity Then
            ' Stored UTC bounds are turned back into local days the same way ApplySlotToUi does,
            ' so an untouched date picker compares equal.
            Dim originalValidFrom = If(
                _currentSlot.ValidFromUtc.HasValue,
                CType(_currentSlot.ValidFromUtc.Value.ToLocalTime().Date, Date?),
                CType(Nothing, Date?))
            Dim originalValidUntil = If(
                _currentSlot.ValidUntilUtc.HasValue,
                CType(_currentSlot.ValidUntilUtc.Value.ToLocalTime().Date, Date?),
                CType(Nothing, Date?))

            If Not Nullable.Equals(dpValidFrom.SelectedDate, originalValidFrom) OrElse
               Not Nullable.Equals(dpValidUntil.SelectedDate, originalValidUntil) Then
                Return True
            End If

            If Not String.Equals(GetTimeValidationMode(), _currentSlot.TimeValidationMode, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Dim originalKeepaliveEnabled = _currentSlot.InactivityLockEnabled
        Dim keepaliveEnabled As Boolean = IsKeepaliveEnabled()
        If keepaliveEnabled <> originalKeepaliveEnabled Then
            Return True
        End If

        ' GetKeepaliveDays falls back to 30 for out-of-range text, so a box showing 400 is
        ' compared as 30.
        If keepaliveEnabled AndAlso GetKeepaliveDays() <> _currentSlot.MaxInactiveDays Then
            Return True
        End If

        Return False

    End Function

    Private Sub UpdateActionState()
        UpdateStartZoneState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Create/save is enabled whenever a profile path exists; remove also needs a loaded slot. The
    ''' button caption and badge switch between setup and save wording depending on the slot.
    ''' </summary>
    Private Sub UpdateStartZoneState()
        Dim isLoggedIn As Boolean = SessionManager.IsLoggedIn
        Dim hasProfilePath As Boolean = isLoggedIn AndAlso Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath)
        Dim hasExistingDeviceLogin As Boolean = _currentSlot IsNot Nothing
        Dim canCreateDeviceLogin As Boolean = hasProfilePath
        Dim canRemoveDeviceLogin As Boolean = hasProfilePath AndAlso hasExistingDeviceLogin

        If btnCreateDeviceLogin IsNot Nothing Then
            btnCreateDeviceLogin.IsEnabled = canCreateDeviceLogin
            btnCreateDeviceLogin.Content = If(hasExistingDeviceLogin, "Änderungen speichern", "Anmeldung aktivieren")
        End If

        If btnRemoveDeviceLogin IsNot Nothing Then
            btnRemoveDeviceLogin.IsEnabled = canRemoveDeviceLogin
        End If

        If bdStartZone IsNot Nothing Then
            ' FindResource throws when the style key is missing, unlike the TryFindResource calls
            ' used for tooltips.
            bdStartZone.Style = TryCast(
                FindResource(
                    If(hasProfilePath,
                       "HeimdallStartZoneReady",
                       "HeimdallStartZoneNotReady")),
                Style)
        End If

        If txtStartZoneBadge IsNot Nothing Then
            If Not hasProfilePath Then
                txtStartZoneBadge.Text = "OFFEN"
            ElseIf hasExistingDeviceLogin Then
                txtStartZoneBadge.Text = "AKTIV"
            Else
                txtStartZoneBadge.Text = "BEREIT"
            End If
        End If

        If txtStartZoneStatus IsNot Nothing Then
            If Not isLoggedIn Then
                txtStartZoneStatus.Text = "Bitte zuerst mit einem Heimdall-Profil anmelden."
            ElseIf String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
                txtStartZoneStatus.Text = "Das aktive Profil ist nicht vollständig verfügbar."
            ElseIf hasExistingDeviceLogin Then
                txtStartZoneStatus.Text = "Die Anmeldung auf diesem Computer ist aktiv. Änderungen können gespeichert werden."
            Else
                txtStartZoneStatus.Text = "Bereit zur Einrichtung auf diesem Gerät."
            End If
        End If
    End Sub

    ''' <summary>
    ''' With a slot, the name line shows the stored label; without one, it shows what is typed. All
    ''' other lines are read from the form controls in both cases, so they include unsaved edits.
    ''' </summary>
    Private Sub UpdateSummary()

        If txtSummary Is Nothing OrElse txtActionContext Is Nothing Then
            Return
        End If

        If Not SessionManager.IsLoggedIn Then
            txtSummary.Text = "Kein Profil angemeldet."
            txtActionContext.Text = "Kein Profil angemeldet."
            Return
        End If

        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            txtSummary.Text = "Das aktive Profil ist nicht vollständig verfügbar."
            txtActionContext.Text = "Das aktive Profil ist nicht vollständig verfügbar."
            Return
        End If

        If _currentSlot IsNot Nothing Then
            Dim label = If(String.IsNullOrWhiteSpace(_currentSlot.Label), "Geräte-Login", _currentSlot.Label)

            txtSummary.Text =
                $"Profil: {SessionManager.CurrentProfile.UserName}{Environment.NewLine}" &
                $"Status: Anmeldung auf diesem Computer aktiv{Environment.NewLine}" &
                $"Name: {label}{Environment.NewLine}" &
                $"Gültigkeit: {GetValiditySummary()}{Environment.NewLine}" &
                $"Zeitquelle: {GetTimeValidationSummary()}{Environment.NewLine}" &
                $"Inaktivitätssperre: {GetKeepaliveSummary()}{Environment.NewLine}" &
                $"Automatische Anmeldung: {GetAutoLoginSummary()}"

            txtActionContext.Text = $"Geräte-Login: {label}"
        Else
            txtSummary.Text =
                $"Profil: {SessionManager.CurrentProfile.UserName}{Environment.NewLine}" &
                $"Status: Anmeldung auf diesem Computer nicht aktiviert{Environment.NewLine}" &
                $"Name: {GetDeviceLabel()}{Environment.NewLine}" &
                $"Gültigkeit: {GetValiditySummary()}{Environment.NewLine}" &
                $"Zeitquelle: {GetTimeValidationSummary()}{Environment.NewLine}" &
                $"Inaktivitätssperre: {GetKeepaliveSummary()}{Environment.NewLine}" &
                $"Automatische Anmeldung: {GetAutoLoginSummary()}"

            txtActionContext.Text = $"Neuer Geräte-Login für Profil: {SessionManager.CurrentProfile.UserName}"
        End If

    End Sub

    ''' <summary>
    ''' Handler for radio button and checkbox changes. It shows or hides the date range and dims the
    ''' inactivity controls, then refreshes the summary and buttons.
    ''' </summary>
    Private Sub InputChanged(sender As Object, e As RoutedEventArgs)
        UpdateValidityUI()
        UpdateKeepaliveUI()
        UpdateSummary()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Date and day-count changes do not affect visibility, so only the summary and buttons are
    ''' refreshed.
    ''' </summary>
    Private Sub DatePickerChanged(sender As Object, e As SelectionChangedEventArgs)

        UpdateSummary()
        UpdateStartZoneState()
    End Sub

    Private Sub KeepaliveDays_TextChanged(sender As Object, e As TextChangedEventArgs)

        UpdateSummary()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Blocks any typed character that is not a digit, so signs and separators cannot be entered.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)

        If Not String.IsNullOrEmpty(e.Text) Then
            e.Handled = e.Text.Any(Function(ch) Not Char.IsDigit(ch))
        End If

    End Sub

    ''' <summary>
    ''' Paste is allowed only for text made entirely of digits. A long run such as 99999999999 still
    ''' passes; it later fails Integer.TryParse and is replaced by the default.
    ''' </summary>
    Private Sub KeepaliveDays_Pasting(sender As Object, e As DataObjectPastingEventArgs)

        If Not e.DataObject.GetDataPresent(DataFormats.Text) Then
            e.CancelCommand()
            Return
        End If

        Dim text As String = TryCast(e.DataObject.GetData(DataFormats.Text), String)

        If String.IsNullOrWhiteSpace(text) OrElse text.Any(Function(ch) Not Char.IsDigit(ch)) Then
            e.CancelCommand()
        End If

    End Sub

    ''' <summary>
    ''' Arrow up and down step the day count by one and are marked handled, so the caret does not
    ''' move.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Up Then
            AdjustKeepaliveDays(1)
            e.Handled = True
        ElseIf e.Key = Key.Down Then
            AdjustKeepaliveDays(-1)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Each wheel event steps one day in the direction of its delta, however far the wheel turned.
    ''' Nothing happens while the field is disabled.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)

        If txtKeepaliveDays IsNot Nothing AndAlso txtKeepaliveDays.IsEnabled Then
            AdjustKeepaliveDays(If(e.Delta > 0, 1, -1))
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Leaving the field normalizes its text, so an invalid entry is visibly replaced before
    ''' saving.
    ''' </summary>
    Private Sub KeepaliveDays_LostFocus(sender As Object, e As RoutedEventArgs)

        NormalizeKeepaliveDays()

    End Sub

    Private Sub btnKeepaliveMinus_Click(sender As Object, e As RoutedEventArgs)

        AdjustKeepaliveDays(-1)

    End Sub

    Private Sub btnKeepalivePlus_Click(sender As Object, e As RoutedEventArgs)

        AdjustKeepaliveDays(1)

    End Sub

    ''' <summary>
    ''' Steps the day count and clamps it to 1..365, starting from 30 when the text cannot be
    ''' parsed. Examples: "abc" plus 1 gives 31; "365" plus 1 gives 365; "1" minus 1 gives 1. The
    ''' text is then selected so typing replaces it.
    ''' </summary>
    Private Sub AdjustKeepaliveDays(delta As Integer)

        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        Dim days As Integer

        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            days = KeepaliveDefaultDays
        End If

        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days + delta))
        txtKeepaliveDays.Text = days.ToString()
        txtKeepaliveDays.SelectAll()

    End Sub

    ''' <summary>
    ''' Clamps the same way without a step. Unparsable text becomes 30, "0" becomes 1, and "400"
    ''' becomes 365. SetKeepaliveDays, by contrast, turns a stored 0 into 30.
    ''' </summary>
    Private Sub NormalizeKeepaliveDays()

        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        Dim days As Integer

        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            days = KeepaliveDefaultDays
        End If

        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days))
        txtKeepaliveDays.Text = days.ToString()

    End Sub

    ''' <summary>
    ''' Strict parse used for saving. It returns False for a missing box, non-numeric text, or
    ''' values outside 1..365, instead of clamping.
    ''' </summary>
    Private Function TryGetKeepaliveDays(ByRef days As Integer) As Boolean

        days = 0

        If txtKeepaliveDays Is Nothing Then
            Return False
        End If

        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            Return False
        End If

        Return days >= KeepaliveMinDays AndAlso days <= KeepaliveMaxDays

    End Function

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' AddLog writes to the same status line as SetStatus, so this message replaces any status
        ' set during the reload.
        RefreshViewState()
        AddLog("Status aktualisiert.")
    End Sub

    Private Sub UpdateValidityUI()

        If rbValidityDateRange IsNot Nothing AndAlso gridDateRange IsNot Nothing Then
            gridDateRange.Visibility = If(rbValidityDateRange.IsChecked = True,
                                          Visibility.Visible,
                                          Visibility.Collapsed)
        End If

    End Sub

    Private Sub UpdateKeepaliveUI()

        If gridKeepaliveDays IsNot Nothing Then
            Dim enabled As Boolean = If(chkKeepaliveEnabled Is Nothing, False, chkKeepaliveEnabled.IsChecked = True)
            gridKeepaliveDays.IsEnabled = enabled
            ' While the lock is off, the inactivity controls stay visible but are dimmed and
            ' disabled.
            gridKeepaliveDays.Opacity = If(enabled, 1.0, 0.55)
        End If

    End Sub

    ''' <summary>
    ''' Date range text for the summary. A missing start is shown as immediate and a missing end as
    ''' open; dates use day.month.year form.
    ''' </summary>
    Private Function GetValiditySummary() As String

        If rbValidityDateRange IsNot Nothing AndAlso rbValidityDateRange.IsChecked = True Then
            Dim validFrom As String = If(dpValidFrom.SelectedDate.HasValue,
                                         dpValidFrom.SelectedDate.Value.ToString("dd.MM.yyyy"),
                                         "sofort")

            Dim validUntil As String = If(dpValidUntil.SelectedDate.HasValue,
                                          dpValidUntil.SelectedDate.Value.ToString("dd.MM.yyyy"),
                                          "offen")

            Return $"Von {validFrom} bis {validUntil}"
        End If

        Return "Unbegrenzt"

    End Function

    ''' <summary>
    ''' Follows GetTimeValidationMode: with unlimited validity no time source is needed.
    ''' </summary>
    Private Function GetTimeValidationSummary() As String

        If rbValidityUnlimited IsNot Nothing AndAlso rbValidityUnlimited.IsChecked = True Then
            Return "Nicht erforderlich"
        End If

        If rbTimeInternetRequired IsNot Nothing AndAlso rbTimeInternetRequired.IsChecked = True Then
            Return "Internetzeit"
        End If

        Return "Computerzeit"

    End Function

    Private Function GetKeepaliveSummary() As String

        If chkKeepaliveEnabled IsNot Nothing AndAlso chkKeepaliveEnabled.IsChecked = True Then
            Return $"Nach {GetKeepaliveDays()} Tagen ohne erfolgreiche Nutzung"
        End If

        Return "Deaktiviert"

    End Function

    Private Function GetDeviceLabel() As String

        If txtDeviceLabel Is Nothing OrElse String.IsNullOrWhiteSpace(txtDeviceLabel.Text) Then
            Return "Geräte-Login"
        End If

        Return txtDeviceLabel.Text.Trim()

    End Function

    ''' <summary>
    ''' Produces the values stored in the slot's TimeValidationMode: "Unlimited", "InternetRequired"
    ''' or "SystemClock". ApplySlotToUi maps only "InternetRequired" to the internet option.
    ''' </summary>
    Private Function GetTimeValidationMode() As String

        If rbValidityUnlimited IsNot Nothing AndAlso rbValidityUnlimited.IsChecked = True Then
            Return "Unlimited"
        End If

        If rbTimeInternetRequired IsNot Nothing AndAlso rbTimeInternetRequired.IsChecked = True Then
            Return "InternetRequired"
        End If

        Return "SystemClock"

    End Function

    Private Function IsKeepaliveEnabled() As Boolean

        Return If(chkKeepaliveEnabled Is Nothing, False, chkKeepaliveEnabled.IsChecked = True)

    End Function

    Private Function GetKeepaliveDays() As Integer

        Dim days As Integer

        If TryGetKeepaliveDays(days) Then
            Return days
        End If

        Return KeepaliveDefaultDays

    End Function

    ''' <summary>
    ''' Start of the selected local day converted to UTC, only with a date range. Example at UTC+1:
    ''' choosing 1 March gives 28 February 23:00 UTC.
    ''' </summary>
    Private Function GetValidFromUtc() As DateTime?

        If rbValidityDateRange IsNot Nothing AndAlso
           rbValidityDateRange.IsChecked = True AndAlso
           dpValidFrom IsNot Nothing Then

            If dpValidFrom.SelectedDate.HasValue Then
                ' The selected date carries no UTC kind, so ToUniversalTime treats it as local
                ' time.
                Return dpValidFrom.SelectedDate.Value.Date.ToUniversalTime()
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' End bound is the last tick of the selected local day, so the whole chosen day is included.
    ''' Example at UTC+1: choosing 31 December gives 23:59:59.9999999 local, which is
    ''' 22:59:59.9999999 UTC.
    ''' </summary>
    Private Function GetValidUntilUtc() As DateTime?

        If rbValidityDateRange IsNot Nothing AndAlso
           rbValidityDateRange.IsChecked = True AndAlso
           dpValidUntil IsNot Nothing Then

            If dpValidUntil.SelectedDate.HasValue Then
                Return dpValidUntil.SelectedDate.Value.Date.AddDays(1).AddTicks(-1).ToUniversalTime()
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Validates the day count (only with the lock on) and the date order (only when both dates are
    ''' set). It then updates the existing slot, or creates a new one after a risk confirmation.
    ''' Each exit leaves the status line holding its AddLog text, since AddLog overwrites the status
    ''' set just before.
    ''' </summary>
    Private Sub btnCreateDeviceLogin_Click(sender As Object, e As RoutedEventArgs)

        If Not SessionManager.IsLoggedIn Then
            SetStatus("Kein Profil angemeldet.")
            AddLog("Aktivierung abgebrochen: kein aktives Profil.")
            Return
        End If

        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            SetStatus("Das aktive Profil ist nicht vollständig verfügbar.")
            AddLog("Aktivierung abgebrochen: aktives Profil nicht vollständig verfügbar.")
            Return
        End If

        Dim keepaliveDaysValue As Integer

        ' An invalid day count is an error only while the lock is enabled; with the lock off the
        ' text is ignored.
        If IsKeepaliveEnabled() AndAlso Not TryGetKeepaliveDays(keepaliveDaysValue) Then
            SetStatus($"Die Inaktivitätssperre muss zwischen {KeepaliveMinDays} und {KeepaliveMaxDays} Tagen liegen.")
            AddLog("Speichern abgebrochen: ungültige Dauer für die Inaktivitätssperre.")

            If txtKeepaliveDays IsNot Nothing Then
                txtKeepaliveDays.Focus()
                txtKeepaliveDays.SelectAll()
            End If

            Return
        End If

        ' Equal start and end dates are allowed; only a start after the end is rejected.
        If rbValidityDateRange IsNot Nothing AndAlso rbValidityDateRange.IsChecked = True AndAlso
           dpValidFrom.SelectedDate.HasValue AndAlso
           dpValidUntil.SelectedDate.HasValue AndAlso
           dpValidFrom.SelectedDate.Value.Date > dpValidUntil.SelectedDate.Value.Date Then

            SetStatus("Der Start der Gültigkeit liegt nach dem Ende.")
            AddLog("Speichern abgebrochen: ungültiger Gültigkeitszeitraum.")
            Return
        End If

        ' For an existing slot with a PIN and a different level pending, the current PIN is
        ' requested and verified before anything is written. A wrong PIN therefore aborts without
        ' saving the settings.
        If _currentSlot IsNot Nothing Then
            Dim pendingPinModeIndex = GetPendingPinModeIndex()
            Dim changePinWithSettings = pendingPinModeIndex > 0 AndAlso
                                        SlotPinService.HasPin(_currentSlot)
            Dim currentPin As String = Nothing
            Dim slotId As String = _currentSlot.SlotId

            If changePinWithSettings Then
                currentPin = PinEntryWindow.RequestModeChange()
                If currentPin Is Nothing Then
                    Return
                End If

                Try
                    SlotPinService.VerifyCurrentPin(
                        SessionManager.CurrentProfilePath, slotId, SlotTypeDeviceLogin, currentPin)
                Catch ex As Exception
                    currentPin = Nothing
                    SetStatus("Die PIN-Schutzstufe wurde nicht geändert.")
                    AddLog("Fehler: " & ex.Message)
                    HeimdallDialogService.ShowWarning("Schutzstufe ändern", ex.Message, Nothing)
                    Return
                End Try
            End If

            Try
                ' Settings are saved before the level change. If the level change fails, the
                ' settings stay saved and the warning says so.
                SaveCurrentDeviceLoginSettings()

                If changePinWithSettings Then
                    Try
                        SlotPinService.ChangeMode(
                            SessionManager.CurrentProfilePath,
                            slotId,
                            SlotTypeDeviceLogin,
                            currentPin,
                            CType(pendingPinModeIndex, SlotPinMode))
                    Catch ex As Exception
                        RefreshViewState()
                        SetStatus("Geräte-Login-Einstellungen gespeichert. Die PIN-Schutzstufe konnte nicht geändert werden.")
                        AddLog("PIN-Schutzstufe nicht geändert: " & ex.Message)
                        HeimdallDialogService.ShowWarning(
                            "Schutzstufe nicht geändert",
                            "Die Geräte-Login-Einstellungen wurden gespeichert, aber die PIN-Schutzstufe konnte nicht geändert werden:" &
                            Environment.NewLine & ex.Message,
                            Nothing)
                        Return
                    End Try
                End If

                ' The reload resets the PIN combobox, which is why a pending level without a PIN
                ' is reselected afterwards.
                RefreshViewState()

                If changePinWithSettings Then
                    SetStatus("Geräte-Login-Einstellungen und PIN-Schutzstufe gespeichert.")
                    AddLog("Geräte-Login-Einstellungen und PIN-Schutzstufe gespeichert.")
                ElseIf pendingPinModeIndex > 0 Then
                    RestorePendingPinMode(pendingPinModeIndex)
                    SetStatus("Geräte-Login-Einstellungen gespeichert. Richte jetzt eine PIN für die gewählte Schutzstufe ein.")
                    AddLog("Geräte-Login-Einstellungen gespeichert; PIN-Einrichtung steht noch aus.")
                Else
                    SetStatus("Geräte-Login-Einstellungen gespeichert.")
                    AddLog("Geräte-Login-Einstellungen gespeichert.")
                End If
            Catch ex As Exception
                SetStatus("Fehler beim Speichern der Geräte-Login-Einstellungen.")
                AddLog("Fehler: " & ex.Message)
            Finally
                ' Drops the reference to the PIN on every exit from the save path.
                currentPin = Nothing
            End Try

            Return
        End If

        ' A new slot lets this Windows account open the profile without the password, so the user
        ' must confirm the stated risk first.
        If Not ConfirmDeviceLoginAction(
            "Geräte-Login aktivieren",
            "Diese Funktion ermöglicht die Anmeldung auf diesem Computer ohne erneute Eingabe des Profilpassworts." & Environment.NewLine & Environment.NewLine &
            "Jede Person mit Zugriff auf dieses Windows-Benutzerkonto kann Heimdall dadurch mit diesem Profil öffnen.",
            "Geräte-Login aktivieren",
            isDestructive:=False) Then
            AddLog("Aktivierung abgebrochen: Risiko-Hinweis nicht bestätigt.")
            Return
        End If

        Try
            CreateDeviceLoginSlot()

            SetStatus("Geräte-Login erfolgreich aktiviert.")
            AddLog("Geräte-Login erfolgreich aktiviert.")
            RefreshViewState()
        Catch ex As Exception
            SetStatus("Fehler beim Aktivieren des Geräte-Logins.")
            AddLog("Fehler: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the form into the slot inside a freshly loaded envelope and saves it. The slot is
    ''' found by KeyId and type, not by enabled state, and a missing envelope or slot throws.
    ''' </summary>
    Private Sub SaveCurrentDeviceLoginSettings()

        If _currentSlot Is Nothing Then
            Throw New InvalidOperationException("Kein aktiver Geräte-Login vorhanden.")
        End If

        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Throw New InvalidOperationException("Das aktive Profil ist nicht vollständig verfügbar.")
        End If

        Dim envelope = ProfileFileService.LoadEnvelope(SessionManager.CurrentProfilePath)

        If envelope Is Nothing OrElse envelope.DeviceLoginSlots Is Nothing Then
            Throw New InvalidOperationException("Die Profilverknüpfung für die Geräteanmeldung konnte nicht geladen werden.")
        End If

        Dim currentSlot = envelope.DeviceLoginSlots.FirstOrDefault(
            Function(s)
                Return s IsNot Nothing AndAlso
                       String.Equals(s.KeyId, _currentSlot.KeyId, StringComparison.Ordinal) AndAlso
                       String.Equals(s.SlotType, SlotTypeDeviceLogin, StringComparison.OrdinalIgnoreCase)
            End Function)

        If currentSlot Is Nothing Then
            Throw New InvalidOperationException("Die Profilverknüpfung für die Geräteanmeldung wurde nicht mehr gefunden.")
        End If

        Dim now As DateTime = DateTime.UtcNow
        Dim keepaliveEnabled As Boolean = IsKeepaliveEnabled()

        ' DisplayName is kept equal to the label.
        currentSlot.Label = GetDeviceLabel()
        currentSlot.DisplayName = currentSlot.Label

        ' Switching to unlimited validity clears both stored bounds, so a later switch back starts
        ' with empty dates.
        If rbValidityDateRange IsNot Nothing AndAlso rbValidityDateRange.IsChecked = True Then
            currentSlot.UnlimitedValidity = False
            currentSlot.ValidFromUtc = GetValidFromUtc()
            currentSlot.ValidUntilUtc = GetValidUntilUtc()
        Else
            currentSlot.UnlimitedValidity = True
            currentSlot.ValidFromUtc = Nothing
            currentSlot.ValidUntilUtc = Nothing
        End If

        currentSlot.TimeValidationMode = GetTimeValidationMode()
        currentSlot.InactivityLockEnabled = keepaliveEnabled

        ' Turning the lock on keeps an existing last-use time but seeds a missing one with now, so
        ' the countdown starts at saving. Turning it off stores 0 days and clears the last-use
        ' time.
        If keepaliveEnabled Then
            currentSlot.MaxInactiveDays = GetKeepaliveDays()

            If Not currentSlot.LastSeenUtc.HasValue Then
                currentSlot.LastSeenUtc = now
            End If
        Else
            currentSlot.MaxInactiveDays = 0
            currentSlot.LastSeenUtc = Nothing
        End If

        currentSlot.UsbHardwareBindingRequired = False
        ' The same timestamp goes into the slot and the envelope.
        currentSlot.UpdatedAtUtc = now
        envelope.UpdatedAtUtc = now

        ProfileFileService.SaveEnvelope(SessionManager.CurrentProfilePath, envelope)

    End Sub

    ''' <summary>
    ''' Creates a new device-login slot from the form. It takes a copy of the profile's root secret,
    ''' requires it to be 32 bytes, and passes it with the options to ProfileFileService, which
    ''' returns the new slot ID, key file path and any error through ByRef arguments.
    ''' </summary>
    Private Sub CreateDeviceLoginSlot()

        Dim rootSecret As Byte() = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()

            If rootSecret Is Nothing OrElse rootSecret.Length <> 32 Then
                Throw New InvalidOperationException("Der Profil-Schlüssel ist nicht verfügbar.")
            End If

            ' Options are built the same way SaveCurrentDeviceLoginSettings writes them, including
            ' 0 days when the lock is off.
            Dim options As New DeviceLoginSlotCreationOptions() With {
                .Label = GetDeviceLabel(),
                .ValidFromUtc = GetValidFromUtc(),
                .ValidUntilUtc = GetValidUntilUtc(),
                .UnlimitedValidity = Not (rbValidityDateRange IsNot Nothing AndAlso rbValidityDateRange.IsChecked = True),
                .TimeValidationMode = GetTimeValidationMode(),
                .InactivityLockEnabled = IsKeepaliveEnabled(),
                .MaxInactiveDays = If(IsKeepaliveEnabled(), GetKeepaliveDays(), 0)
            }

            Dim slotId As String = Nothing
            Dim deviceKeyFilePath As String = Nothing
            Dim errorMessage As String = Nothing

            If Not ProfileFileService.AddDeviceLoginSlot(SessionManager.CurrentProfilePath, rootSecret, options,
                                                         slotId, deviceKeyFilePath, errorMessage) Then
                Throw New InvalidOperationException(
                    If(String.IsNullOrWhiteSpace(errorMessage),
                       "Die Profilverknüpfung für die Geräteanmeldung konnte nicht gespeichert werden.",
                       errorMessage))
            End If

            ' Both AddLog calls write to the status line, so only the second text remains, and the
            ' caller then replaces it with its own success message.
            AddLog($"Lokale Schlüsseldatei erstellt: {deviceKeyFilePath}")
            AddLog("Verknüpfung im Profil gespeichert.")
        Finally
            ' The secret copy is zeroed in Finally, so it is wiped even when creation throws.
            SecureZeroSafe(rootSecret)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the active profile's slot and key file after confirmation, then clears a matching
    ''' auto-login entry and reloads.
    ''' </summary>
    Private Sub btnRemoveDeviceLogin_Click(sender As Object, e As RoutedEventArgs)

        If _currentSlot Is Nothing Then
            SetStatus("Kein aktiver Geräte-Login vorhanden.")
            Return
        End If

        If Not ConfirmDeviceLoginAction(
            "Geräte-Login entfernen",
            "Der Geräte-Login dieses Profils wird von diesem Rechner entfernt." & Environment.NewLine & Environment.NewLine &
            "Die lokale Schlüsseldatei und die zugehörige Verknüpfung im Profil werden gelöscht. Das Profil selbst bleibt erhalten.",
            "Geräte-Login entfernen",
            isDestructive:=True) Then
            Return
        End If

        Try
            Dim errorMessage As String = Nothing
            ' Profile path and key ID are captured before removal, so the auto-login cleanup uses
            ' the values of the removed slot; RefreshViewState then clears _currentSlot.
            Dim removedProfilePath As String = SessionManager.CurrentProfilePath
            Dim removedKeyId As String = _currentSlot.KeyId

            If Not ProfileFileService.RemoveDeviceLoginSlot(
                        removedProfilePath,
                        removedKeyId,
                        True,
                        errorMessage) Then

                Throw New InvalidOperationException(
                    If(String.IsNullOrWhiteSpace(errorMessage),
                       "Geräte-Login konnte nicht entfernt werden.",
                       errorMessage))
            End If

            LocalUiStateService.ClearDeviceAutoLoginIfMatches(removedProfilePath, removedKeyId)

            SetStatus("Geräte-Login entfernt.")
            AddLog("Geräte-Login entfernt.")
            RefreshViewState()
        Catch ex As Exception
            SetStatus("Fehler beim Entfernen des Geräte-Logins.")
            AddLog("Fehler: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a warning dialog with a confirm button and "Nichts ändern". Default and cancel results
    ''' are both No, and only a non-null result equal to Yes counts as confirmation.
    ''' </summary>
    Private Function ConfirmDeviceLoginAction(
        title As String,
        message As String,
        confirmCaption As String,
        isDestructive As Boolean) As Boolean

        Dim result = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = title,
            .Message = message,
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition)() From {
                New HeimdallDialogButtonDefinition(confirmCaption, HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .IsDestructiveAction = isDestructive,
            .MinDialogWidth = 600,
            .MaxDialogWidth = 820
        })

        Return result IsNot Nothing AndAlso result.Result = HeimdallDialogResult.Yes

    End Function

    Private Sub SetStatus(text As String)

        If txtStatus IsNot Nothing Then
            txtStatus.Text = text
        End If

    End Sub

    ''' <summary>
    ''' Writes to the status line. There is no separate log, so each call replaces the previous
    ''' status text.
    ''' </summary>
    Private Sub AddLog(text As String)

        SetStatus(text)

    End Sub

    ''' <summary>
    ''' Tolerates Nothing, because CreateDeviceLoginSlot can reach Finally before the secret copy
    ''' exists.
    ''' </summary>
    Private Sub SecureZeroSafe(buffer As Byte())

        If buffer IsNot Nothing Then
            HeimdallCrypto.SecureZero(buffer)
        End If

    End Sub

End Class
