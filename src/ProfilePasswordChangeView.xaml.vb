' Code-behind for a WPF view that changes the active profile's password in three stages. First a
' read-only preflight checks the profile and its local and online vaults, then the user enters and
' confirms a new password, then ProfilePasswordChangeService prepares and commits the change. The
' flags _preflightReady, _isPreparing, _commitStarted and _changeCompleted, plus _preparedResult,
' form the state that every handler consults. UpdatePasswordInputState and UpdateActionZoneState
' derive the enabled controls and the start-zone banner from that state, so a handler that changes
' a flag calls them afterwards. A checkbox selects profile-only mode; the mode is passed to both
' preflight and prepare, and turning it on reruns the preflight.
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Help

''' <summary>
''' Code-behind paired with the XAML that declares the named controls used throughout, such as
''' pwdNewPassword, lstLog and bdStartZone.
''' </summary>
Public Class ProfilePasswordChangeView
    ''' <summary>
    ''' True only after a preflight returned Success, which unlocks password input. A new preflight,
    ''' a mode switch, a reload or a finished commit clears it again.
    ''' </summary>
    Private _preflightReady As Boolean
    ''' <summary>
    ''' Set for the whole prepare-and-commit run in btnPreparePasswordChange_Click and reset in its
    ''' Finally. It blocks a second start and keeps the inputs locked.
    ''' </summary>
    Private _isPreparing As Boolean
    ''' <summary>
    ''' Set just before the commit call. From then on, errors are reported as an interrupted change
    ''' rather than a failed preparation, and the Unloaded handler leaves prepared candidates alone.
    ''' It stays True after the commit until the next preflight resets it.
    ''' </summary>
    Private _commitStarted As Boolean
    ''' <summary>
    ''' Holds a successful prepare result from preparation until the end of the commit. While it is
    ''' non-null, the password panel, the mode checkbox and the preflight button stay disabled, and
    ''' CleanupCurrentPreparation hands it back to the service.
    ''' </summary>
    Private _preparedResult As ProfilePasswordChangePrepareResult
    ''' <summary>
    ''' Keeps the LogService subscription to one per load, because Loaded can fire more than once.
    ''' </summary>
    Private _logHandlerRegistered As Boolean
    ''' <summary>
    ''' Once True, the start zone shows the finished state, and the generator and mode handlers
    ''' ignore input. LoadActiveProfileSummary clears it on each load.
    ''' </summary>
    Private _changeCompleted As Boolean
    ''' <summary>
    ''' The button that opened the help slider, so focus can return to it when the slider closes.
    ''' </summary>
    Private _lastHelpButton As Button
    ''' <summary>
    ''' Track whether each field currently shows its plaintext TextBox instead of the PasswordBox.
    ''' The toggle buttons flip these values.
    ''' </summary>
    Private _showNewPassword As Boolean
    Private _showRepeatedPassword As Boolean
    ''' <summary>
    ''' True while code copies text between a PasswordBox and its plaintext twin, so the TextChanged
    ''' handlers do not write the same value back.
    ''' </summary>
    Private _syncingPasswordVisibility As Boolean

    ''' <summary>
    ''' Fixed status colours for dots and header text: idle grey, success green, warning amber,
    ''' danger red and accent blue. The secondary text brush is the footer fallback when no
    ''' BrushTextMuted resource is found.
    ''' </summary>
    Private ReadOnly _idleBrush As Brush = New SolidColorBrush(Color.FromRgb(100, 116, 139))
    Private ReadOnly _successBrush As Brush = New SolidColorBrush(Color.FromRgb(52, 211, 153))
    Private ReadOnly _warningBrush As Brush = New SolidColorBrush(Color.FromRgb(245, 158, 11))
    Private ReadOnly _dangerBrush As Brush = New SolidColorBrush(Color.FromRgb(248, 113, 113))
    Private ReadOnly _accentBrush As Brush = New SolidColorBrush(Color.FromRgb(56, 189, 248))
    Private ReadOnly _secondaryTextBrush As Brush = New SolidColorBrush(Color.FromRgb(148, 163, 184))

    ''' <summary>
    ''' Shared by all help buttons. It records the sender, which becomes Nothing if it is not a
    ''' Button, and opens the slider with a JSON path relative to the help content.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        ProfilePasswordChangeHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub PreflightHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/VoraussetzungenUndTresore.json")
    End Sub

    Private Sub ProfileOnlyHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/NurProfilModus.json")
    End Sub

    Private Sub NewPasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/NeuesProfilpasswort.json")
    End Sub

    Private Sub ChangesHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/WasWirdGeaendert.json")
    End Sub

    Private Sub LoginResetHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/UsbUndGeraeteanmeldung.json")
    End Sub

    Private Sub SafeProcessHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ProfilePasswordChange/SichererAblauf.json")
    End Sub

    ''' <summary>
    ''' Restores keyboard focus to the help button that opened the slider. If no button was
    ''' recorded, focus stays where it is.
    ''' </summary>
    Private Sub ProfilePasswordChangeHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same gate as PasswordGenerator_PasswordSelected: the generator opens only while a successful
    ''' preflight allows input and no change is running or finished.
    ''' </summary>
    Private Sub GenerateNewPassword_Click(sender As Object, e As RoutedEventArgs)
        If Not Core.SessionManager.IsLoggedIn OrElse Not _preflightReady OrElse _isPreparing OrElse _commitStarted OrElse _changeCompleted OrElse Not pnlPasswordInput.IsEnabled Then
            Return
        End If

        ProfilePasswordChangeGeneratorSlider.ShowGenerator()
    End Sub

    ''' <summary>
    ''' The gate is checked again here because the view's state may have changed while the generator
    ''' was open.
    ''' </summary>
    Private Sub PasswordGenerator_PasswordSelected(sender As Object, e As PasswordSelectedEventArgs)
        If Not Core.SessionManager.IsLoggedIn OrElse Not _preflightReady OrElse _isPreparing OrElse _commitStarted OrElse _changeCompleted OrElse Not pnlPasswordInput.IsEnabled Then
            Return
        End If

        ' Both fields are masked first, so the plaintext boxes are cleared and do not hold the
        ' generated password. The same value then goes into both PasswordBoxes, so they match at
        ' once.
        SetNewPasswordVisibility(False)
        SetRepeatedPasswordVisibility(False)
        pwdNewPassword.Password = e.Password
        pwdNewPasswordRepeat.Password = e.Password
        ' Setting Password in code is followed by an explicit refresh of the match indicator and
        ' the start button.
        UpdatePasswordMatchState()
    End Sub

    ''' <summary>
    ''' Returns focus to the first password field only if the view is still loaded and input is
    ''' enabled.
    ''' </summary>
    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        If IsLoaded AndAlso pnlPasswordInput.IsEnabled Then
            pwdNewPassword.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Flips the tracked state and moves focus into whichever control becomes visible.
    ''' </summary>
    Private Sub ToggleNewPassword_Click(sender As Object, e As RoutedEventArgs)
        SetNewPasswordVisibility(Not _showNewPassword, True)
    End Sub

    Private Sub ToggleNewPasswordRepeat_Click(sender As Object, e As RoutedEventArgs)
        SetRepeatedPasswordVisibility(Not _showRepeatedPassword, True)
    End Sub

    Private Sub SetNewPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        _showNewPassword = showPlainText
        SetPasswordFieldVisibility(pwdNewPassword, txtNewPasswordVisible, btnToggleNewPassword, showPlainText, focusField)
    End Sub

    Private Sub SetRepeatedPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        _showRepeatedPassword = showPlainText
        SetPasswordFieldVisibility(pwdNewPasswordRepeat, txtNewPasswordRepeatVisible, btnToggleNewPasswordRepeat, showPlainText, focusField)
    End Sub

    ''' <summary>
    ''' Swaps a PasswordBox and its plaintext TextBox in place, and does nothing if any of the three
    ''' controls is missing. Showing copies the password into the TextBox and puts the caret at the
    ''' end. Hiding clears the TextBox so no plaintext copy is left behind. The guard flag is raised
    ''' for the whole swap because setting plainText.Text raises TextChanged, which would otherwise
    ''' write the value back into the PasswordBox.
    ''' </summary>
    Private Sub SetPasswordFieldVisibility(passwordBox As PasswordBox, plainText As TextBox, toggleButton As Button, showPlainText As Boolean, focusField As Boolean)
        If passwordBox Is Nothing OrElse plainText Is Nothing OrElse toggleButton Is Nothing Then
            Return
        End If

        _syncingPasswordVisibility = True
        Try
            If showPlainText Then
                plainText.Text = passwordBox.Password
                passwordBox.Visibility = Visibility.Collapsed
                plainText.Visibility = Visibility.Visible
                toggleButton.Content = "Verbergen"

                If focusField Then
                    plainText.CaretIndex = plainText.Text.Length
                    plainText.Focus()
                End If
            Else
                plainText.Visibility = Visibility.Collapsed
                passwordBox.Visibility = Visibility.Visible
                plainText.Clear()
                toggleButton.Content = "Anzeigen"

                If focusField Then
                    passwordBox.Focus()
                End If
            End If
        Finally
            ' Reset in Finally so an exception cannot leave the TextChanged handlers permanently
            ' muted.
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies every edit in the visible TextBox back into the PasswordBox. The match check and the
    ''' prepare step read only PasswordBox.Password, so they see what the user typed even while
    ''' plaintext is shown.
    ''' </summary>
    Private Sub NewPasswordVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _syncingPasswordVisibility OrElse pwdNewPassword Is Nothing Then
            Return
        End If

        ' Raised around the copy so a handler triggered by the PasswordBox change does not echo
        ' back into the TextBox logic.
        _syncingPasswordVisibility = True
        Try
            pwdNewPassword.Password = txtNewPasswordVisible.Text
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Same copying and guard rules as above, for the repeat field.
    ''' </summary>
    Private Sub NewPasswordRepeatVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _syncingPasswordVisibility OrElse pwdNewPasswordRepeat Is Nothing Then
            Return
        End If

        _syncingPasswordVisibility = True
        Try
            pwdNewPasswordRepeat.Password = txtNewPasswordRepeatVisible.Text
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Named controls exist only after InitializeComponent, so all setup follows it. The view
    ''' starts with an unchecked preflight and locked password input; profile data is read later in
    ''' the Loaded handler.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()
        AddHandler Loaded, AddressOf ProfilePasswordChangeView_Loaded
        AddHandler Unloaded, AddressOf ProfilePasswordChangeView_Unloaded
        ResetPreflightDisplay()
        UpdatePasswordInputState()
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnRunPreflight, "Voraussetzungen prüfen", "Prüft das aktive Profil sowie die benötigten lokalen und Online-Tresore. Dabei werden keine Daten verändert.")
        SetHeimdallToolTip(txtProfilePath, "Speicherort des Profils", "Zeigt den Speicherort der aktuell geöffneten Profildatei.")
        SetHeimdallToolTip(txtProfileId, "Interne Profilkennung", "Interne Kennung, mit der Heimdall dieses Profil eindeutig zuordnet.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren", "Entfernt die sichtbaren Einträge aus dem Protokoll dieses Passwortwechsels.")
        SetHeimdallToolTip(pwdNewPassword, "Neues Profilpasswort", "Dieses Passwort ersetzt das bisherige Profilpasswort. Ob Tresore ebenfalls umgestellt werden, hängt vom gewählten Modus ab.")
        SetHeimdallToolTip(btnToggleNewPassword, "Neues Profilpasswort anzeigen oder verbergen", "Zeigt das neue Profilpasswort bei Bedarf vorübergehend im Klartext an.")
        SetHeimdallToolTip(btnGenerateNewPassword, "Neues Profilpasswort generieren", "Öffnet den Heimdall-Passwortgenerator. 'Automatisch einfügen' übernimmt das neue Passwort in beide Eingabefelder.")
        SetHeimdallToolTip(chkAllowProfilePasswordChangeWithoutLocalVaults, "Nur Profilpasswort ändern", "Startet nach dem Aktivieren automatisch die Nur-Profil-Prüfung. Lokale Tresore werden geprüft, Fehler blockieren den Wechsel aber nicht. Online-Tresore werden nicht geprüft und kein Tresor wird verändert.")
        SetHeimdallToolTip(pwdNewPasswordRepeat, "Profilpasswort wiederholen", "Wiederhole das neue Profilpasswort, um Eingabefehler auszuschließen.")
        SetHeimdallToolTip(btnToggleNewPasswordRepeat, "Wiederholung anzeigen oder verbergen", "Zeigt die Wiederholung des neuen Profilpassworts bei Bedarf vorübergehend im Klartext an.")
        SetHeimdallToolTip(btnPreparePasswordChange, "Profilpasswort ändern", "Startet den Passwortwechsel. Heimdall bereitet den neuen Zustand zuerst vollständig vor und prüft ihn, bevor die Umstellung abgeschlossen wird.")
    End Sub

    ''' <summary>
    ''' Builds a two-part tooltip, a styled title over a wrapped body up to 400 units wide, and
    ''' replaces any existing tooltip. Styles are looked up with TryFindResource, so a missing style
    ''' leaves the default look instead of throwing. ShowOnDisabled lets the explanation appear on
    ''' buttons that are currently disabled.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then
            Return
        End If

        Dim panel As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim bodyBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 400
        }
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        panel.Children.Add(titleBlock)
        panel.Children.Add(bodyBlock)

        element.ToolTip = New ToolTip() With {.Content = panel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Translates internal English terms in service messages into German UI wording, using
    ''' case-sensitive ordinal replacements; Nothing becomes an empty string. The order matters:
    ''' "Vaults" is replaced before "Vault", so "2 Vaults ready" becomes "2 Tresore ready" rather
    ''' than "2 Tresors ready". Only the listed substrings change.
    ''' </summary>
    Private Shared Function ToUserFacingMessage(message As String) As String
        Return (If(message, String.Empty)).
            Replace("RootSecret", "Profil-Schlüssel").
            Replace("Root-Secret", "Profil-Schlüssel").
            Replace("ProfileId", "interne Profilkennung").
            Replace("Vaults", "Tresore").
            Replace("Vault", "Tresor").
            Replace("Device-Key", "Geräte-Schlüssel").
            Replace("Device-Login", "Geräteanmeldung").
            Replace("USB-Key", "USB-Schlüssel").
            Replace("Commit", "Abschluss").
            Replace("Cleanup", "Bereinigung").
            Replace("Rollback", "Rückkehr zum vorherigen Zustand").
            Replace("Login-Recovery", "Wiederherstellung bei der Anmeldung").
            Replace("Rename-Stand", "Sicherheitszustand").
            Replace("read-only", "ohne Änderungen").
            Replace("Session", "aktive Sitzung")
    End Function

    ''' <summary>
    ''' Looks the footer TextBlock up by name and does nothing if no such element exists. The entry
    ''' assembly is preferred, with the executing assembly as the fallback when GetEntryAssembly
    ''' returns Nothing.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim footerVersionText = TryCast(FindName("txtFooterVersion"), TextBlock)
        If footerVersionText Is Nothing Then Return

        Dim appAssembly = Reflection.Assembly.GetEntryAssembly()
        If appAssembly Is Nothing Then
            appAssembly = Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim appVersion = appAssembly.GetName().Version
        footerVersionText.Text = If(appVersion Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(appVersion))
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim displayVersion As String = version.Major.ToString() & "." & version.Minor.ToString()
        If version.Build > 0 OrElse version.Revision > 0 Then
            displayVersion &= "." & Math.Max(0, version.Build).ToString()
        End If

        If version.Revision > 0 Then
            displayVersion &= "." & version.Revision.ToString()
        End If

        Return displayVersion
    End Function

    ''' <summary>
    ''' Runs on every load, not just the first. It resubscribes to the log, rereads the active
    ''' profile and, through LoadActiveProfileSummary, wipes any previous result.
    ''' </summary>
    Private Sub ProfilePasswordChangeView_Loaded(sender As Object, e As RoutedEventArgs)
        If Not _logHandlerRegistered Then
            AddHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = True
        End If

        LoadActiveProfileSummary()
        UpdateActionZoneState()
    End Sub

    ''' <summary>
    ''' Hides the generator slider and unsubscribes from the log, so the event no longer references
    ''' this view or updates it while unloaded. It also discards prepared candidates unless a commit
    ''' has begun.
    ''' </summary>
    Private Sub ProfilePasswordChangeView_Unloaded(sender As Object, e As RoutedEventArgs)
        ProfilePasswordChangeGeneratorSlider.Visibility = Visibility.Collapsed

        If _logHandlerRegistered Then
            RemoveHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = False
        End If

        ' Once a commit has started, the prepared state is left to the commit path, which keeps
        ' recovery data for the next login according to its footer texts.
        If Not _commitStarted Then
            CleanupCurrentPreparation()
        End If
    End Sub

    ''' <summary>
    ''' LogAdded may be raised on any thread. Calls off the UI thread are marshalled synchronously
    ''' with Dispatcher.Invoke and re-enter this method. Only messages containing "| Profilpasswort
    ''' |" in any case are listed, so "INFO | Profilpasswort | Prepare" is shown and a message
    ''' without that marker is not.
    ''' </summary>
    Private Sub OnLogAdded(message As String)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() OnLogAdded(message))
            Return
        End If

        If lstLog IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(message) AndAlso message.IndexOf("| Profilpasswort |", StringComparison.OrdinalIgnoreCase) >= 0 Then
            lstLog.Items.Add(message)

            ' Caps the list at 500 entries by dropping the oldest. Adding a 501st entry removes
            ' item 0, so the newest entry is last and is scrolled into view.
            While lstLog.Items.Count > 500
                lstLog.Items.RemoveAt(0)
            End While

            Dim lastItem = lstLog.Items(lstLog.Items.Count - 1)
            lstLog.ScrollIntoView(lastItem)
        End If
    End Sub

    ''' <summary>
    ''' Only the on-screen list is emptied.
    ''' </summary>
    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        If lstLog IsNot Nothing Then
            lstLog.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Resets the whole view to a fresh state and then shows the active profile. Without a login or
    ''' a profile path, the preflight button is disabled. If BuildInventory returns Nothing, its
    ''' error text is shown translated, and the preflight button stays enabled so a check can still
    ''' be attempted.
    ''' </summary>
    Private Sub LoadActiveProfileSummary()
        _changeCompleted = False
        ResetPreflightDisplay()
        ClearPasswordInput()
        ResetOperationProgress()

        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            txtProfileName.Text = "Kein aktives Profil"
            txtProfilePath.Text = "Bitte zuerst mit einem Profil anmelden."
            txtProfileId.Text = "Interne Profilkennung: —"
            btnRunPreflight.IsEnabled = False
            txtHeaderState.Text = "Nicht verfügbar"
            txtHeaderState.Foreground = _dangerBrush
            SetFooterStatus("Kein aktives Profil geladen.")
            UpdateActionZoneState()
            Return
        End If

        btnRunPreflight.IsEnabled = True

        Dim errorMessage As String = Nothing
        Dim inventory = ProfilePasswordChangeService.BuildInventory(errorMessage)
        ' No UpdateActionZoneState call is needed on this branch; the Loaded handler calls it
        ' right after this method returns.
        If inventory Is Nothing Then
            txtProfileName.Text = "Aktives Profil konnte nicht gelesen werden"
            txtProfilePath.Text = SessionManager.CurrentProfilePath
            txtProfileId.Text = "Interne Profilkennung: —"
            txtHeaderState.Text = "Fehler"
            txtHeaderState.Foreground = _dangerBrush
            SetFooterStatus(If(String.IsNullOrWhiteSpace(errorMessage), "Profil konnte nicht vorbereitet werden.", ToUserFacingMessage(errorMessage)))
            Return
        End If

        txtProfileName.Text = If(String.IsNullOrWhiteSpace(inventory.ProfileName), "Aktives Profil", inventory.ProfileName)
        txtProfilePath.Text = inventory.ProfilePath
        txtProfileId.Text = "Interne Profilkennung: " & If(String.IsNullOrWhiteSpace(inventory.ProfileId), "—", inventory.ProfileId)
        txtHeaderState.Text = "Bereit zur Prüfung"
        txtHeaderState.Foreground = _accentBrush
        SetFooterStatus("Profil geladen. Voraussetzungen können geprüft werden.")
        UpdateActionZoneState()
    End Sub

    ''' <summary>
    ''' True only when the checkbox exists and is checked; a missing control gives False.
    ''' </summary>
    Private Function IsProfileOnlyModeSelected() As Boolean
        Return (chkAllowProfilePasswordChangeWithoutLocalVaults IsNot Nothing AndAlso chkAllowProfilePasswordChangeWithoutLocalVaults.IsChecked).Value
    End Function

    ''' <summary>
    ''' Switching modes invalidates everything done so far: prepared candidates are discarded, the
    ''' preflight result and typed passwords are cleared, and the vault cards are reset. The handler
    ''' does nothing while a change is being prepared or committed, or after one has finished.
    ''' Turning profile-only mode on starts a new preflight right away; turning it off waits for the
    ''' user to press the preflight button.
    ''' </summary>
    Private Async Sub ProfileOnlyOverride_Changed(sender As Object, e As RoutedEventArgs)
        If _isPreparing OrElse _commitStarted OrElse _changeCompleted Then
            Return
        End If

        CleanupCurrentPreparation()
        _preflightReady = False
        ClearPasswordInput()
        ResetVaultCardsOnly()

        Dim profileOnlyModeSelected = IsProfileOnlyModeSelected()
        If profileOnlyModeSelected Then
            txtHeaderState.Text = "Nur Profil ausgewählt"
            txtHeaderState.Foreground = _warningBrush
            txtPreflightMessage.Text = "Nur-Profil-Modus aktiviert. Lokale Tresore werden erneut geprüft; Fehler blockieren den Profilpasswortwechsel nicht. Online-Tresore werden nicht geprüft und kein Tresor wird verändert."
            SetFooterStatus("Nur-Profil-Modus aktiviert. Prüfung wird automatisch gestartet …")
        Else
            txtHeaderState.Text = "Nicht geprüft"
            txtHeaderState.Foreground = _accentBrush
            txtPreflightMessage.Text = "Die Voraussetzungen wurden noch nicht geprüft."
            SetFooterStatus("Standardmodus aktiviert. Bitte die Voraussetzungen erneut prüfen.")
        End If

        ResetOperationProgress()
        UpdatePasswordInputState()
        UpdateActionZoneState()

        ' Runs only when logged in; otherwise the preflight would just replace the footer with a
        ' login warning.
        If profileOnlyModeSelected AndAlso Core.SessionManager.IsLoggedIn Then
            Await RunPreflightForCurrentModeAsync()
        End If
    End Sub

    Private Async Sub btnRunPreflight_Click(sender As Object, e As RoutedEventArgs)
        Await RunPreflightForCurrentModeAsync()
    End Sub

    ''' <summary>
    ''' Runs the read-only check of profile and vaults for the selected mode, inside a
    ''' HeimdallOperationService critical-operation scope that spans the whole run, including the
    ''' await. The mode is read once before the UI is locked, and the checkbox stays disabled until
    ''' the run ends. Earlier preparations and password input are discarded first, so a successful
    ''' result always starts from empty fields. The Finally relabels the button for another run and
    ''' re-enables the checkbox only when nothing is prepared and the change is not completed.
    ''' </summary>
    Private Async Function RunPreflightForCurrentModeAsync() As Task
        If Not SessionManager.IsLoggedIn Then
            SetFooterStatus("Keine aktive Anmeldung.")
            Return
        End If

        Dim profileOnlyModeSelected = IsProfileOnlyModeSelected()
        Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            CleanupCurrentPreparation()
            _commitStarted = False
            _preflightReady = False
            ClearPasswordInput()
            UpdatePasswordInputState()
            ' Locks the preflight and mode controls, so neither a second run nor a mode switch can
            ' start while this one awaits.
            btnRunPreflight.IsEnabled = False
            btnRunPreflight.Content = "Prüfung läuft …"
            chkAllowProfilePasswordChangeWithoutLocalVaults.IsEnabled = False
            txtHeaderState.Text = If(profileOnlyModeSelected, "Prüfung läuft – nur Profil", "Prüfung läuft")
            txtHeaderState.Foreground = _warningBrush
            txtPreflightMessage.Text = If(profileOnlyModeSelected, "Lokale Tresore werden geprüft. Fehler werden als Warnung angezeigt und blockieren den Nur-Profil-Modus nicht. Online-Tresore werden nicht geprüft.", "Lokale und benötigte Online-Tresore werden geprüft, ohne sie zu verändern.")
            ' All six cards show amber "running" until RenderPreflightResult overwrites them with
            ' the real states.
            SetAllDots(_warningBrush)
            SetAllStatusText("Prüfung läuft …")
            SetFooterStatus(If(profileOnlyModeSelected, "Voraussetzungen für den Nur-Profil-Wechsel werden geprüft …", "Voraussetzungen für den Passwortwechsel werden geprüft …"))
            ShowOperationProgress("Prüfung läuft ...", If(profileOnlyModeSelected, "Lokale Tresore werden geprüft. Online-Tresore bleiben unberührt.", "Lokale und benötigte Online-Tresore werden geprüft, ohne sie zu verändern."))
            UpdateActionZoneState()

            Try
                Dim result = Await ProfilePasswordChangeService.RunPreflightAsync(profileOnlyModeSelected)
                RenderPreflightResult(result)
            Catch ex As Exception
                _preflightReady = False
                txtHeaderState.Text = "Prüfung fehlgeschlagen"
                txtHeaderState.Foreground = _dangerBrush
                txtPreflightMessage.Text = "Die Vorprüfung konnte nicht abgeschlossen werden: " & ex.Message
                SetFooterStatus("Prüfung fehlgeschlagen.")
                CompleteOperationProgress("Prüfung fehlgeschlagen", ToUserFacingMessage(ex.Message), False)
            Finally
                btnRunPreflight.IsEnabled = SessionManager.IsLoggedIn
                btnRunPreflight.Content = "Erneut prüfen"
                chkAllowProfilePasswordChangeWithoutLocalVaults.IsEnabled = Not _changeCompleted AndAlso _preparedResult Is Nothing
                UpdatePasswordInputState()
                UpdateActionZoneState()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Performs the actual change. It validates both fields again, converts the password to UTF-8
    ''' bytes, prepares candidates and then commits them with the same bytes. All of this happens
    ''' inside one critical-operation scope.
    ''' </summary>
    Private Async Sub btnPreparePasswordChange_Click(sender As Object, e As RoutedEventArgs)
        If _isPreparing OrElse Not _preflightReady Then
            Return
        End If

        Dim newPassword As String = pwdNewPassword.Password
        Dim repeatedPassword As String = pwdNewPasswordRepeat.Password
        Dim profileOnlyModeSelected = IsProfileOnlyModeSelected()

        ' Empty or mismatched input only refreshes the match indicator and starts nothing. The
        ' comparison is ordinal, so "Passwort" and "passwort" count as different.
        If String.IsNullOrEmpty(newPassword) OrElse Not String.Equals(newPassword, repeatedPassword, StringComparison.Ordinal) Then
            UpdatePasswordMatchState()
            Return
        End If

        ' Masking both fields clears the plaintext TextBoxes before the long-running operation
        ' starts.
        SetNewPasswordVisibility(False, False)
        SetRepeatedPasswordVisibility(False, False)

        Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            ' Declared outside the Try so the Finally can zero it on every exit path, including
            ' the early Return after a failed preparation.
            Dim passwordBytes As Byte() = Nothing
            _isPreparing = True
            _commitStarted = False
            UpdatePasswordInputState()
            btnRunPreflight.IsEnabled = False
            chkAllowProfilePasswordChangeWithoutLocalVaults.IsEnabled = False
            txtHeaderState.Text = If(profileOnlyModeSelected, "Nur-Profil-Wechsel wird vorbereitet", "Passwortwechsel wird vorbereitet")
            txtHeaderState.Foreground = _warningBrush
            txtPreflightMessage.Text = If(profileOnlyModeSelected, "Heimdall bereitet ausschließlich das Profil mit dem neuen Passwort vor und prüft es. Lokale und Online-Tresore werden weder vorbereitet noch verändert.", "Heimdall bereitet zuerst das Profil und alle benötigten Tresore mit dem neuen Passwort vor und prüft sie. Erst danach wird auf den neuen Zustand umgestellt.")
            SetFooterStatus("Passwortwechsel läuft …")
            ShowOperationProgress("Passwortwechsel läuft ...", If(profileOnlyModeSelected, "Nur das Profil wird für das neue Passwort vorbereitet. Tresore bleiben unverändert.", "Profil und Tresore werden für das neue Profilpasswort vorbereitet."))
            UpdateActionZoneState()

            Try
                ' The services receive the password only as this byte array. Prepare and commit
                ' get the same array, which the Finally overwrites with zeros.
                passwordBytes = Encoding.UTF8.GetBytes(newPassword)
                Dim prepareResult = Await ProfilePasswordChangeService.PreparePasswordChangeAsync(passwordBytes, profileOnlyModeSelected)
                If prepareResult Is Nothing Then
                    Throw New InvalidOperationException("Vorbereitung wurde ohne Ergebnis beendet.")
                End If

                ' A failed preparation keeps _preflightReady, so once the Finally re-enables the
                ' panel the user can retry without a new preflight. A failed result is never
                ' stored in _preparedResult.
                If Not prepareResult.Success Then
                    txtHeaderState.Text = "Vorbereitung fehlgeschlagen"
                    txtHeaderState.Foreground = _dangerBrush
                    txtPreflightMessage.Text = If(String.IsNullOrWhiteSpace(prepareResult.Message), "Es konnten nicht alle Kandidaten vorbereitet werden.", prepareResult.Message)
                    SetFooterStatus("Passwortwechsel abgebrochen. Aktive Dateien wurden nicht verändert.")
                    CompleteOperationProgress("Vorbereitung fehlgeschlagen", txtPreflightMessage.Text, False)
                    Return
                End If

                ' From here on the prepared result is kept and _commitStarted is True. An
                ' exception is then reported as an interrupted change, and Unloaded will not clean
                ' up the candidates.
                _preparedResult = prepareResult
                _commitStarted = True
                txtHeaderState.Text = If(prepareResult.ProfileOnly, "Neues Profil wird aktiviert", "Neuer Zustand wird aktiviert")
                txtHeaderState.Foreground = _warningBrush
                txtPreflightMessage.Text = If(prepareResult.ProfileOnly, "Während der Umstellung hält Heimdall das bisherige Profil als Sicherheitsreserve bereit. Tresore bleiben vollständig unverändert.", "Während der Umstellung hält Heimdall den bisherigen Zustand als Sicherheitsreserve bereit. Erst nach erfolgreicher Prüfung von Profil, Tresoren und aktiver Sitzung wird der Wechsel abgeschlossen.")
                ShowOperationProgress("Sichere Umstellung läuft ...", If(prepareResult.ProfileOnly, "Das neue Profil wird aktiviert und die aktive Sitzung anschließend aktualisiert.", "Lokale und Online-Tresore werden auf den neuen Zustand umgestellt und geprüft. Das Profil wird zuletzt aktiviert."))

                ' The commit receives the prepare result together with the same password bytes.
                Dim commitResult = Await ProfilePasswordChangeService.CommitPreparedPasswordChangeAsync(prepareResult, passwordBytes)
                If commitResult Is Nothing Then
                    Throw New InvalidOperationException("Passwortwechsel wurde ohne Commit-Ergebnis beendet.")
                End If

                ' The summary starts with the translated commit message. Success adds counters and
                ' notes; failure adds only the warnings.
                Dim summary As New StringBuilder()
                summary.AppendLine(ToUserFacingMessage(commitResult.Message))

                If commitResult.Success Then
                    summary.AppendLine()
                    ' Profile-only mode shows no vault counters.
                    If prepareResult.ProfileOnly Then
                        summary.AppendLine("Tresore verändert: Nein")
                    Else
                        summary.AppendLine("Lokale Tresore aktualisiert: " & commitResult.LocalVaultsCommitted.ToString())
                        summary.AppendLine("Online-Tresore aktualisiert: " & commitResult.OnlineVaultsCommitted.ToString())
                    End If
                    summary.AppendLine("Profil umgestellt: " & If(commitResult.ProfileCommitted, "Ja", "Nein"))
                    summary.AppendLine("Aktive Sitzung aktualisiert: " & If(commitResult.SessionUpdated, "Ja", "Nein"))
                    summary.AppendLine("Entfernte USB-Schlüsseldateien: " & commitResult.DeletedUsbKeyFiles.ToString())
                    summary.AppendLine("Entfernte Geräte-Schlüsseldateien: " & commitResult.DeletedDeviceKeyFiles.ToString())

                    ' A pending cleanup still counts as success; the texts say it continues at a
                    ' later login.
                    If commitResult.CleanupPending Then
                        summary.AppendLine()
                        summary.AppendLine("Die abschließende Bereinigung steht noch aus und wird von Heimdall bei einer späteren Anmeldung fortgesetzt.")
                    End If

                    If commitResult.Warnings IsNot Nothing AndAlso commitResult.Warnings.Count > 0 Then
                        summary.AppendLine()
                        summary.AppendLine("Hinweise:")
                        For Each warning In commitResult.Warnings
                            summary.AppendLine("• " & ToUserFacingMessage(warning))
                        Next
                    End If

                    txtHeaderState.Text = "Passwortwechsel abgeschlossen"
                    txtHeaderState.Foreground = _successBrush
                    txtPreflightMessage.Text = summary.ToString()
                    SetFooterStatus("Profilpasswort geändert. USB-Schlüssel und Geräteanmeldung müssen neu eingerichtet werden.")
                    ' Set before the Finally runs, so the Finally keeps the preflight button and
                    ' mode checkbox disabled and the start zone shows the finished banner.
                    _changeCompleted = True
                    CompleteOperationProgress("Passwortwechsel abgeschlossen", If(commitResult.CleanupPending, "Der neue Zustand ist aktiv. Die abschließende Bereinigung wird bei einer späteren Anmeldung fortgesetzt.", If(prepareResult.ProfileOnly, "Profil und aktive Sitzung wurden erfolgreich umgestellt. Tresore blieben unverändert.", "Profil, Tresore und aktive Sitzung wurden erfolgreich auf den neuen Zustand umgestellt.")), True)
                Else
                    If commitResult.Warnings IsNot Nothing AndAlso commitResult.Warnings.Count > 0 Then
                        summary.AppendLine()
                        For Each warning In commitResult.Warnings
                            summary.AppendLine("• " & ToUserFacingMessage(warning))
                        Next
                    End If

                    txtHeaderState.Text = "Passwortwechsel unterbrochen"
                    txtHeaderState.Foreground = _dangerBrush
                    txtPreflightMessage.Text = summary.ToString()
                    SetFooterStatus("Der Wechsel konnte nicht abgeschlossen werden. Wiederherstellungsdaten bleiben für die nächste Anmeldung erhalten.")
                    CompleteOperationProgress("Passwortwechsel unterbrochen", "Wiederherstellungsdaten bleiben für die nächste Anmeldung erhalten.", False)
                End If

                ' Reached after both a successful and a failed commit. The prepared result is
                ' dropped without cleanup, the preflight must be repeated, and the typed passwords
                ' are cleared.
                _preparedResult = Nothing
                _preflightReady = False
                ClearPasswordInput()
            Catch ex As Exception
                txtHeaderState.Text = If(_commitStarted, "Passwortwechsel unterbrochen", "Vorbereitung fehlgeschlagen")
                txtHeaderState.Foreground = _dangerBrush
                txtPreflightMessage.Text = ToUserFacingMessage(ex.Message)
                SetFooterStatus(If(_commitStarted, "Wiederherstellungsdaten bleiben erhalten.", "Aktive Dateien wurden nicht verändert."))
                CompleteOperationProgress(If(_commitStarted, "Passwortwechsel unterbrochen", "Vorbereitung fehlgeschlagen"), ToUserFacingMessage(ex.Message), False)
            Finally
                ' Zeroes the UTF-8 copy on every exit path, including the early Return.
                SecureZeroSafe(passwordBytes)
                _isPreparing = False
                btnRunPreflight.IsEnabled = SessionManager.IsLoggedIn AndAlso _preparedResult Is Nothing AndAlso Not _changeCompleted
                chkAllowProfilePasswordChangeWithoutLocalVaults.IsEnabled = Not _changeCompleted AndAlso _preparedResult Is Nothing
                UpdatePasswordInputState()
                UpdateActionZoneState()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Applies a preflight result in order: the profile header from the inventory when present,
    ''' then each vault card, then _preflightReady from result.Success. A Nothing result is treated
    ''' as a blocked check with all dots red. Vault kinds absent from VaultResults keep the "Nicht
    ''' geprüft" state set by ResetVaultCardsOnly.
    ''' </summary>
    Private Sub RenderPreflightResult(result As ProfilePasswordChangePreflightResult)
        If result Is Nothing Then
            _preflightReady = False
            txtHeaderState.Text = "Kein Ergebnis"
            txtHeaderState.Foreground = _dangerBrush
            txtPreflightMessage.Text = "Die Prüfung wurde ohne Ergebnis beendet."
            SetAllDots(_dangerBrush)
            SetAllStatusText("Kein Ergebnis")
            SetFooterStatus("Prüfung ohne Ergebnis beendet.")
            Return
        End If

        If result.Inventory IsNot Nothing Then
            txtProfileName.Text = If(String.IsNullOrWhiteSpace(result.Inventory.ProfileName), "Aktives Profil", result.Inventory.ProfileName)
            txtProfilePath.Text = result.Inventory.ProfilePath
            txtProfileId.Text = "Interne Profilkennung: " & If(String.IsNullOrWhiteSpace(result.Inventory.ProfileId), "—", result.Inventory.ProfileId)
        End If

        ResetVaultCardsOnly()

        For Each vaultResult In result.VaultResults
            RenderVaultResult(vaultResult)
        Next

        ' The only place in this view that sets _preflightReady to True.
        _preflightReady = result.Success
        If result.Success Then
            txtHeaderState.Text = If(result.ProfileOnly, "Nur-Profil-Wechsel bereit", "Prüfung erfolgreich")
            txtHeaderState.Foreground = _successBrush
            txtPreflightMessage.Text = If(String.IsNullOrWhiteSpace(result.Message), If(result.ProfileOnly, "Nur das Profil wird geändert. Tresore bleiben unverändert.", "Alle benötigten Tresore sind verfügbar."), ToUserFacingMessage(result.Message))
            SetFooterStatus(If(result.ProfileOnly, "Nur-Profil-Modus bereit. Das neue Profilpasswort kann eingegeben werden.", "Prüfung erfolgreich. Das neue Profilpasswort kann eingegeben werden."))
            CompleteOperationProgress("Prüfung abgeschlossen", If(result.ProfileOnly, "Der Profilwechsel ist freigegeben. Lokale und Online-Tresore bleiben unverändert.", "Alle benötigten lokalen und Online-Tresore sind bereit."), True)
        Else
            txtHeaderState.Text = "Passwortwechsel blockiert"
            txtHeaderState.Foreground = _dangerBrush
            txtPreflightMessage.Text = If(String.IsNullOrWhiteSpace(result.Message), "Mindestens ein benötigter Tresor ist nicht verfügbar.", ToUserFacingMessage(result.Message))
            SetFooterStatus("Passwortwechsel blockiert. Bitte die fehlerhafte Tresorprüfung beachten.")
            CompleteOperationProgress("Passwortwechsel blockiert", txtPreflightMessage.Text, False)
        End If

        ' The Nothing branch skips this call; the caller's Finally updates the action zone anyway.
        UpdateActionZoneState()
    End Sub

    ''' <summary>
    ''' Maps a vault kind to its pair of local and online cards. Nothing and unlisted kinds leave
    ''' the cards unchanged.
    ''' </summary>
    Private Sub RenderVaultResult(result As ProfilePasswordChangeVaultPreflightResult)
        If result Is Nothing Then
            Return
        End If

        Select Case result.Kind
            Case ProfilePasswordChangeVaultKind.PasswordManager
                RenderCheck(dotPasswordLocal, txtPasswordLocal, result.LocalState, result.LocalMessage)
                RenderCheck(dotPasswordOnline, txtPasswordOnline, result.OnlineState, result.OnlineMessage)
            Case ProfilePasswordChangeVaultKind.Notes
                RenderCheck(dotNotesLocal, txtNotesLocal, result.LocalState, result.LocalMessage)
                RenderCheck(dotNotesOnline, txtNotesOnline, result.OnlineState, result.OnlineMessage)
            Case ProfilePasswordChangeVaultKind.Urls
                RenderCheck(dotUrlsLocal, txtUrlsLocal, result.LocalState, result.LocalMessage)
                RenderCheck(dotUrlsOnline, txtUrlsOnline, result.OnlineState, result.OnlineMessage)
        End Select
    End Sub

    ''' <summary>
    ''' Ready gives green, Failed gives red and any other state gives grey. An empty message falls
    ''' back to a default text for the state, and the tooltip repeats the card text.
    ''' </summary>
    Private Sub RenderCheck(dot As Ellipse, textBlock As TextBlock, state As ProfilePasswordChangeCheckState, message As String)
        If dot Is Nothing OrElse textBlock Is Nothing Then
            Return
        End If

        Select Case state
            Case ProfilePasswordChangeCheckState.Ready
                dot.Fill = _successBrush
            Case ProfilePasswordChangeCheckState.Failed
                dot.Fill = _dangerBrush
            Case Else
                dot.Fill = _idleBrush
        End Select

        textBlock.Text = If(String.IsNullOrWhiteSpace(message), GetDefaultStateText(state), ToUserFacingMessage(message))
        SetHeimdallToolTip(textBlock, "Prüfergebnis", textBlock.Text)
    End Sub

    ''' <summary>
    ''' Any state other than Ready or Failed reads as "not required".
    ''' </summary>
    Private Shared Function GetDefaultStateText(state As ProfilePasswordChangeCheckState) As String
        Select Case state
            Case ProfilePasswordChangeCheckState.Ready
                Return "Bereit"
            Case ProfilePasswordChangeCheckState.Failed
                Return "Fehlgeschlagen"
            Case Else
                Return "Nicht erforderlich"
        End Select
    End Function

    ''' <summary>
    ''' Re-evaluates the match state on every change to a password input.
    ''' </summary>
    Private Sub PasswordInput_Changed(sender As Object, e As RoutedEventArgs)
        UpdatePasswordMatchState()
    End Sub

    ''' <summary>
    ''' Input is open only after a successful preflight, while nothing is being prepared and no
    ''' prepared result is pending. Without a preflight a hint explains why; otherwise the match
    ''' state is recomputed, which also refreshes the start zone.
    ''' </summary>
    Private Sub UpdatePasswordInputState()
        pnlPasswordInput.IsEnabled = _preflightReady AndAlso Not _isPreparing AndAlso _preparedResult Is Nothing

        If Not _preflightReady Then
            dotPasswordMatch.Fill = _idleBrush
            txtPasswordMatch.Text = "Nach erfolgreicher Prüfung wird die Passworteingabe freigeschaltet."
            UpdatePrepareButtonState()
            Return
        End If

        UpdatePasswordMatchState()
    End Sub

    ''' <summary>
    ''' Covers four cases: both fields empty gives grey, one empty gives amber, equal (ordinal)
    ''' gives green and different gives red. For example "abc" and "abc " are red because of the
    ''' trailing space. Every path ends in UpdatePrepareButtonState, so the start button follows the
    ''' indicator.
    ''' </summary>
    Private Sub UpdatePasswordMatchState()
        If Not _preflightReady Then
            UpdatePrepareButtonState()
            Return
        End If

        Dim firstPassword As String = pwdNewPassword.Password
        Dim secondPassword As String = pwdNewPasswordRepeat.Password

        If String.IsNullOrEmpty(firstPassword) AndAlso String.IsNullOrEmpty(secondPassword) Then
            dotPasswordMatch.Fill = _idleBrush
            txtPasswordMatch.Text = "Noch kein neues Profilpasswort eingegeben."
        ElseIf String.IsNullOrEmpty(firstPassword) OrElse String.IsNullOrEmpty(secondPassword) Then
            dotPasswordMatch.Fill = _warningBrush
            txtPasswordMatch.Text = "Bitte das neue Profilpasswort in beiden Feldern eingeben."
        ElseIf String.Equals(firstPassword, secondPassword, StringComparison.Ordinal) Then
            dotPasswordMatch.Fill = _successBrush
            txtPasswordMatch.Text = "Die beiden Eingaben stimmen überein."
        Else
            dotPasswordMatch.Fill = _dangerBrush
            txtPasswordMatch.Text = "Die beiden Eingaben stimmen nicht überein."
        End If

        UpdatePrepareButtonState()
    End Sub

    ''' <summary>
    ''' Delegates entirely to UpdateActionZoneState.
    ''' </summary>
    Private Sub UpdatePrepareButtonState()
        UpdateActionZoneState()
    End Sub

    ''' <summary>
    ''' Sets the start-zone style, status text, badge and start button in priority order: finished,
    ''' then running, then ready or open according to GetPasswordChangeMissingReason. FindResource
    ''' throws if a key is absent, so both HeimdallStartZone styles must be reachable. The method
    ''' returns early until the named elements exist.
    ''' </summary>
    Private Sub UpdateActionZoneState()
        If bdStartZone Is Nothing OrElse txtStartZoneStatus Is Nothing OrElse txtStartZoneBadge Is Nothing OrElse btnPreparePasswordChange Is Nothing Then
            Return
        End If

        If _changeCompleted Then
            bdStartZone.Style = CType(FindResource("HeimdallStartZoneReady"), Style)
            txtStartZoneStatus.Text = "Profilpasswort wurde erfolgreich geändert."
            txtStartZoneBadge.Text = "FERTIG"
            btnPreparePasswordChange.IsEnabled = False
            btnPreparePasswordChange.Content = "Passwort geändert"
            Return
        End If

        ' Besides a run in progress, this also covers a successful prepared result that is still
        ' stored after the run ended, for example when the commit threw.
        If _isPreparing OrElse (_preparedResult IsNot Nothing AndAlso _preparedResult.Success) Then
            bdStartZone.Style = CType(FindResource("HeimdallStartZoneNotReady"), Style)
            txtStartZoneStatus.Text = "Passwortwechsel läuft. Bitte Heimdall nicht schließen."
            txtStartZoneBadge.Text = "LÄUFT"
            btnPreparePasswordChange.IsEnabled = False
            btnPreparePasswordChange.Content = "Passwortwechsel läuft …"
            Return
        End If

        Dim missingReason = GetPasswordChangeMissingReason()
        Dim ready = String.IsNullOrWhiteSpace(missingReason)

        bdStartZone.Style = CType(FindResource(If(ready, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        txtStartZoneStatus.Text = If(ready, If(IsProfileOnlyModeSelected(), "Nur das Profil wird geändert. Tresore bleiben unverändert.", "Alle Voraussetzungen erfüllt."), missingReason)
        txtStartZoneBadge.Text = If(ready, "BEREIT", "OFFEN")
        btnPreparePasswordChange.IsEnabled = ready
        btnPreparePasswordChange.Content = "Passwort ändern"
    End Sub

    ''' <summary>
    ''' An empty string means ready. Checks run from the most basic to the most specific, so without
    ''' a login the user sees the login hint even if the fields are also empty.
    ''' </summary>
    Private Function GetPasswordChangeMissingReason() As String
        If Not SessionManager.IsLoggedIn Then
            Return "Bitte zuerst ein Profil anmelden."
        End If

        If Not _preflightReady Then
            Return "Bitte zuerst die Prüfung der Voraussetzungen erfolgreich abschließen."
        End If

        If pwdNewPassword Is Nothing OrElse pwdNewPasswordRepeat Is Nothing OrElse String.IsNullOrEmpty(pwdNewPassword.Password) OrElse String.IsNullOrEmpty(pwdNewPasswordRepeat.Password) Then
            Return "Bitte das neue Profilpasswort zweimal eingeben."
        End If

        If Not String.Equals(pwdNewPassword.Password, pwdNewPasswordRepeat.Password, StringComparison.Ordinal) Then
            Return "Die beiden Eingaben stimmen nicht überein."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Hides the progress panel and resets the bar to 0 and the default header.
    ''' </summary>
    Private Sub ResetOperationProgress()
        If bdProgressPanel Is Nothing OrElse prgProcessing Is Nothing Then
            Return
        End If

        bdProgressPanel.Visibility = Visibility.Collapsed
        prgProcessing.IsIndeterminate = False
        prgProcessing.Value = 0

        If txtProgressHeader IsNot Nothing Then
            txtProgressHeader.Text = "Passwortwechsel"
        End If

        If txtProgressDetail IsNot Nothing Then
            txtProgressDetail.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Shows an indeterminate bar for a run of unknown length. Value is set to 0 first, so an
    ''' earlier full bar does not reappear when indeterminate mode ends.
    ''' </summary>
    Private Sub ShowOperationProgress(headerText As String, detailText As String)
        If bdProgressPanel Is Nothing OrElse prgProcessing Is Nothing Then
            Return
        End If

        bdProgressPanel.Visibility = Visibility.Visible
        prgProcessing.Value = 0
        prgProcessing.IsIndeterminate = True

        If txtProgressHeader IsNot Nothing Then
            txtProgressHeader.Text = headerText
        End If

        If txtProgressDetail IsNot Nothing Then
            txtProgressDetail.Text = detailText
        End If
    End Sub

    ''' <summary>
    ''' Stops the animation and keeps the panel visible, with a full bar on success and an empty bar
    ''' on failure.
    ''' </summary>
    Private Sub CompleteOperationProgress(headerText As String, detailText As String, success As Boolean)
        If bdProgressPanel Is Nothing OrElse prgProcessing Is Nothing Then
            Return
        End If

        bdProgressPanel.Visibility = Visibility.Visible
        prgProcessing.IsIndeterminate = False
        prgProcessing.Value = If(success, 100, 0)

        If txtProgressHeader IsNot Nothing Then
            txtProgressHeader.Text = headerText
        End If

        If txtProgressDetail IsNot Nothing Then
            txtProgressDetail.Text = detailText
        End If
    End Sub

    ''' <summary>
    ''' Hands a pending prepared result back to the service for cleanup. Any exception from the
    ''' service is swallowed, and the Finally clears the field either way, so callers continue from
    ''' a fresh state.
    ''' </summary>
    Private Sub CleanupCurrentPreparation()
        If _preparedResult Is Nothing Then
            Return
        End If

        Try
            ProfilePasswordChangeService.CleanupPreparedCandidates(_preparedResult)
        Catch
        Finally
            _preparedResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the array with zeros through CryptographicOperations.ZeroMemory; a Nothing buffer
    ''' is ignored.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then
            Return
        End If

        System.Security.Cryptography.CryptographicOperations.ZeroMemory(buffer)
    End Sub

    ''' <summary>
    ''' Masks both fields first, which empties the plaintext TextBoxes under the sync guard, then
    ''' clears the PasswordBoxes.
    ''' </summary>
    Private Sub ClearPasswordInput()
        SetNewPasswordVisibility(False, False)
        SetRepeatedPasswordVisibility(False, False)

        If pwdNewPassword IsNot Nothing Then
            pwdNewPassword.Clear()
        End If

        If pwdNewPasswordRepeat IsNot Nothing Then
            pwdNewPasswordRepeat.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Revokes preflight readiness and resets the header and vault cards to "not checked". It does
    ''' not touch the password fields or the action zone.
    ''' </summary>
    Private Sub ResetPreflightDisplay()
        _preflightReady = False
        txtHeaderState.Text = "Nicht geprüft"
        txtHeaderState.Foreground = _accentBrush
        txtPreflightMessage.Text = "Die Voraussetzungen wurden noch nicht geprüft."
        ResetVaultCardsOnly()
    End Sub

    ''' <summary>
    ''' Sets all six cards, including their tooltips, to grey "Nicht geprüft".
    ''' </summary>
    Private Sub ResetVaultCardsOnly()
        SetDotAndText(dotPasswordLocal, txtPasswordLocal, _idleBrush, "Nicht geprüft")
        SetDotAndText(dotPasswordOnline, txtPasswordOnline, _idleBrush, "Nicht geprüft")
        SetDotAndText(dotNotesLocal, txtNotesLocal, _idleBrush, "Nicht geprüft")
        SetDotAndText(dotNotesOnline, txtNotesOnline, _idleBrush, "Nicht geprüft")
        SetDotAndText(dotUrlsLocal, txtUrlsLocal, _idleBrush, "Nicht geprüft")
        SetDotAndText(dotUrlsOnline, txtUrlsOnline, _idleBrush, "Nicht geprüft")
    End Sub

    ''' <summary>
    ''' Unlike SetDotAndText, this and SetAllStatusText write the controls directly and assume they
    ''' exist. They leave tooltips unchanged, so a card's tooltip keeps its previous text while a
    ''' check runs.
    ''' </summary>
    Private Sub SetAllDots(brush As Brush)
        dotPasswordLocal.Fill = brush
        dotPasswordOnline.Fill = brush
        dotNotesLocal.Fill = brush
        dotNotesOnline.Fill = brush
        dotUrlsLocal.Fill = brush
        dotUrlsOnline.Fill = brush
    End Sub

    Private Sub SetAllStatusText(value As String)
        txtPasswordLocal.Text = value
        txtPasswordOnline.Text = value
        txtNotesLocal.Text = value
        txtNotesOnline.Text = value
        txtUrlsLocal.Text = value
        txtUrlsOnline.Text = value
    End Sub

    ''' <summary>
    ''' Tolerates missing controls and also refreshes the card's tooltip to match its text.
    ''' </summary>
    Private Sub SetDotAndText(dot As Ellipse, textBlock As TextBlock, brush As Brush, value As String)
        If dot IsNot Nothing Then
            dot.Fill = brush
        End If

        If textBlock IsNot Nothing Then
            textBlock.Text = value
            SetHeimdallToolTip(textBlock, "Prüfstatus", value)
        End If
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string. The colour comes from the application's BrushTextMuted
    ''' resource, with _secondaryTextBrush as the fallback.
    ''' </summary>
    Private Sub SetFooterStatus(message As String)
        If txtFooterStatus IsNot Nothing Then
            txtFooterStatus.Text = If(message, String.Empty)
            Dim brush As Brush = TryCast(TryFindResource("BrushTextMuted"), Brush)
            txtFooterStatus.Foreground = If(brush, _secondaryTextBrush)
        End If
    End Sub

End Class
