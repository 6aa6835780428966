' Encrypts or decrypts text in a WPF view, using either a typed password or a profile key picked
' from a list. Every change to the input funnels into UpdateUiState. That method asks
' ConversionReason about each direction, then enables the buttons and sets the status texts from
' the answers. ConvertAsync runs the real work through the crypto service, and _busy blocks a
' second run while one is in progress. Session events are hooked on Loaded and unhooked on
' Unloaded; they wipe the inputs and bump _generation, so a conversion already in flight drops its
' result. A masked password box and a plain-text box mirror each other, and
' _syncingPasswordVisibility stops the copies from echoing back and forth.
Imports System.Windows
Imports System.Windows.Controls

Namespace Views

Partial Public Class QuickCryptView
    ''' <summary>
    ''' True for the whole span of ConvertAsync. While it is set, new conversions return at once and
    ''' the toggle, generator, copy and clear controls stay disabled.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Only ClearSensitive increments this. ConvertAsync captures it before awaiting and drops its
    ''' result or error text if it changed meanwhile. For example, it captures 3, the session ends
    ''' and the value becomes 4, so the result is discarded.
    ''' </summary>
    Private _generation As Integer
    ''' <summary>
    ''' Stays false until InitializeComponent has finished. Events raised while the XAML loads then
    ''' return early from ModeChanged and UpdateUiState instead of touching controls that are not
    ''' built yet.
    ''' </summary>
    Private _uiReady As Boolean
    ''' <summary>
    ''' Records the running direction, so the busy status text says decrypting or encrypting.
    ''' </summary>
    Private _decrypting As Boolean
    ''' <summary>
    ''' Stays Nothing when the help was opened by something other than a Button.
    ''' </summary>
    Private _lastHelpButton As Button
    Private _isPasswordShown As Boolean
    ''' <summary>
    ''' While this is true, neither password control's change handler copies its value into the
    ''' other. This prevents a copy from triggering a copy back.
    ''' </summary>
    Private _syncingPasswordVisibility As Boolean

    ''' <summary>
    ''' Remembers the invoking button before showing the help panel, so QuickCryptHelpSlider_Closed
    ''' can return focus to it.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        QuickCryptHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub CredentialHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "QuickCrypt/QuickKeyUndPasswort.json")
    End Sub

    Private Sub InputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "QuickCrypt/EingabeUndHQC1.json")
    End Sub

    Private Sub ResultHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "QuickCrypt/ErgebnisUndZwischenablage.json")
    End Sub

    Private Sub ShortcutHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "QuickCrypt/UmwandelnUndShortcuts.json")
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the help button used last.
    ''' </summary>
    Private Sub QuickCryptHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then _lastHelpButton.Focus()
    End Sub

    Private Sub GeneratePassword_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse Not IsPasswordMode() Then Return
        QuickCryptPasswordGeneratorSlider.ShowGenerator()
    End Sub

    ''' <summary>
    ''' The guard is checked again because the mode or busy state can change while the generator
    ''' panel is open.
    ''' </summary>
    Private Sub PasswordGenerator_PasswordSelected(
        sender As Object,
        e As PasswordSelectedEventArgs)

        If _busy OrElse Not IsPasswordMode() Then Return
        Password.Password = e.Password
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Focuses whichever of the two password controls is currently visible.
    ''' </summary>
    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        If Not IsPasswordMode() Then Return
        If _isPasswordShown Then
            PasswordVisible.Focus()
        Else
            Password.Focus()
        End If
    End Sub

    Private Sub TogglePassword_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse Not IsPasswordMode() Then Return
        SetPasswordVisibility(Not _isPasswordShown, True)
    End Sub

    ''' <summary>
    ''' Showing copies the password into the text box; hiding clears the text box, so no plain copy
    ''' is left behind. The guard flag is held across the switch, so the TextChanged caused by that
    ''' copy or clear is not written back into the PasswordBox. Does nothing if the controls do not
    ''' exist yet.
    ''' </summary>
    Private Sub SetPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        If Password Is Nothing OrElse PasswordVisible Is Nothing OrElse btnTogglePassword Is Nothing Then Return
        _syncingPasswordVisibility = True
        Try
            _isPasswordShown = showPlainText
            If showPlainText Then
                PasswordVisible.Text = Password.Password
                Password.Visibility = Visibility.Collapsed
                PasswordVisible.Visibility = Visibility.Visible
                btnTogglePassword.Content = "Verbergen"

                If focusField Then
                    ' Puts the caret at the end, so typing continues after the existing
                    ' characters.
                    PasswordVisible.CaretIndex = PasswordVisible.Text.Length
                    PasswordVisible.Focus()
                End If
            Else
                PasswordVisible.Visibility = Visibility.Collapsed
                Password.Visibility = Visibility.Visible
                PasswordVisible.Clear()
                btnTogglePassword.Content = "Anzeigen"

                If focusField Then Password.Focus()
            End If
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes edits made in the plain-text box back into the PasswordBox. The flag stops
    ''' PasswordChanged from mirroring the value back again.
    ''' </summary>
    Private Sub VisiblePassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _syncingPasswordVisibility OrElse Password Is Nothing Then Return
        _syncingPasswordVisibility = True
        Try
            Password.Password = PasswordVisible.Text
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' _uiReady is set right after InitializeComponent, so the three calls that follow actually act
    ''' on the created controls. Session handlers are attached on Loaded rather than here, so they
    ''' pair with their removal on Unloaded.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _uiReady = True
        ApplyCredentialVisibility()
        UpdateFooterVersion()
        UpdateUiState()
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        AddHandler Core.SessionManager.SessionEnding, AddressOf SessionEnded
        AddHandler Core.SessionManager.SessionStarted, AddressOf SessionStarted
        RefreshKeys()
    End Sub

    ''' <summary>
    ''' Without a logged-in profile, the key list is emptied and password mode is forced. Otherwise
    ''' the list is filled from a profile snapshot, the preferred key id is preselected, and the
    ''' first entry is used when that id is not in the list. Errors land in the status line, and the
    ''' Finally block refreshes the UI state in every case.
    ''' </summary>
    Private Sub RefreshKeys()
        Try
            If Not Core.SessionManager.IsLoggedIn Then
                Keys.ItemsSource = Nothing
                rbPassword.IsChecked = True
                Status.Text = "Passwortmodus bereit. Ein Profil ist dafür nicht erforderlich."
                Return
            End If

            ' Only KeyId and DisplayName are copied out before the Using block disposes the
            ' snapshot.
            Using snapshot = Core.QuickCryptProfileService.ReadSnapshot()
                Keys.ItemsSource = snapshot.Data.
                    Keys.
                    Select(Function(k) New Models.QuickCryptKeyInfo() With {.KeyId = k.KeyId, .DisplayName = k.DisplayName}).
                    ToList()
                Dim currentKey As String = Core.QuickCryptCryptoService.GetPreferredKeyId(snapshot.Data)
                Keys.SelectedItem = Keys.Items.Cast(Of Models.QuickCryptKeyInfo)().
                    FirstOrDefault(Function(k) k.KeyId = currentKey)
                If Keys.SelectedIndex < 0 AndAlso Keys.Items.Count > 0 Then Keys.SelectedIndex = 0
            End Using
        Catch ex As Exception
            Status.Text = ex.Message
        Finally
            UpdateUiState()
        End Try
    End Sub

    ''' <summary>
    ''' Unhooked so a view that is no longer loaded gets no session callbacks; the inputs are wiped
    ''' when it leaves.
    ''' </summary>
    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler Core.SessionManager.SessionEnding, AddressOf SessionEnded
        RemoveHandler Core.SessionManager.SessionStarted, AddressOf SessionStarted
        ClearSensitive()
    End Sub

    ''' <summary>
    ''' The work goes through Dispatcher.Invoke, so control access happens on the view's thread
    ''' whichever thread raises the event. Password mode is forced because QuickKeys need a
    ''' logged-in profile.
    ''' </summary>
    Private Sub SessionEnded(reason As Core.SessionEndReason)
        Dispatcher.Invoke(Sub()
                              ClearSensitive()
                              rbPassword.IsChecked = True
                          End Sub)
    End Sub

    ''' <summary>
    ''' Clears first, then loads the key list of the newly started session.
    ''' </summary>
    Private Sub SessionStarted()
        Dispatcher.Invoke(Sub()
                              ClearSensitive()
                              RefreshKeys()
                          End Sub)
    End Sub

    ''' <summary>
    ''' Bumping _generation first marks any pending ConvertAsync result as stale before the fields
    ''' are emptied.
    ''' </summary>
    Private Sub ClearSensitive()
        _generation += 1
        Input.Clear()
        Output.Clear()
        SetPasswordVisibility(False, False)
        Password.Clear()
        Keys.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' IsChecked is nullable; Nothing counts as not password mode.
    ''' </summary>
    Private Function IsPasswordMode() As Boolean
        Return rbPassword.IsChecked.GetValueOrDefault()
    End Function

    Private Sub ApplyCredentialVisibility()
        Dim passwordMode = IsPasswordMode()
        Keys.Visibility = If(passwordMode, Visibility.Collapsed, Visibility.Visible)
        PasswordEntryPanel.Visibility = If(passwordMode, Visibility.Visible, Visibility.Collapsed)
        CredentialLabel.Text = If(passwordMode, "Passwort", "QuickKey")
    End Sub

    ''' <summary>
    ''' Hides the plain text, swaps the credential controls and discards the typed password, so no
    ''' password carries over into the other mode.
    ''' </summary>
    Private Sub ModeChanged(sender As Object, e As RoutedEventArgs)
        If Not _uiReady Then Return
        SetPasswordVisibility(False, False)
        ApplyCredentialVisibility()
        Password.Clear()
        UpdateUiState()
    End Sub

    Private Sub KeyChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateUiState()
    End Sub

    Private Sub TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' While the plain text is shown, mirrors each PasswordBox change into it, unless the change
    ''' itself came from mirroring.
    ''' </summary>
    Private Sub PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isPasswordShown AndAlso Not _syncingPasswordVisibility Then
            _syncingPasswordVisibility = True
            Try
                PasswordVisible.Text = Password.Password
            Finally
                _syncingPasswordVisibility = False
            End Try
        End If
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the given direction may start; otherwise returns the first blocking
    ''' reason as user text. The order is: busy, critical profile operation, empty input, the
    ''' direction check, then the credential check. For example, the plain input "hello" yields the
    ''' HQC1 message for decrypt, while encrypt moves on to the credential check.
    ''' </summary>
    Private Function ConversionReason(decrypt As Boolean) As String
        If _busy Then Return "Text wird verarbeitet …"
        If Core.QuickCryptProfileService.IsCriticalOperationActive() Then Return "Bitte den laufenden Vorgang abschließen lassen."
        If String.IsNullOrEmpty(Input.Text) Then Return "Bitte Text eingeben."
        If decrypt Then
            ' Trim accepts pasted text with surrounding whitespace; the prefix test is ordinal and
            ' case-sensitive.
            If Not Input.Text.Trim().StartsWith("HQC1:", StringComparison.Ordinal) Then Return "Zum Entschlüsseln einen vollständigen HQC1-Text einfügen."
        Else
            ' The limit counts UTF-8 bytes, 1,048,576 of them, not characters. For example,
            ' 600,000 "ä" characters take 1,200,000 bytes and are rejected.
            If System.Text.Encoding.UTF8.GetByteCount(Input.Text) > 1024 * 1024 Then Return "Der Text darf zum Verschlüsseln höchstens 1 MiB groß sein."
        End If
        If IsPasswordMode() Then
            ' A password made only of whitespace counts as missing.
            If String.IsNullOrWhiteSpace(Password.Password) Then Return "Bitte ein Passwort eingeben."
        Else
            If Not Core.SessionManager.IsLoggedIn Then Return "Bitte ein Profil anmelden oder Passwort wählen."
            If TryCast(Keys.SelectedItem, Models.QuickCryptKeyInfo) Is Nothing Then Return "Bitte einen QuickKey auswählen oder Passwort wählen."
        End If
        Return Nothing
    End Function

    Private Sub UpdateUiState()
        If Not _uiReady Then Return

        ' QuickKey mode can be chosen only while a profile is logged in.
        rbQuickKey.IsEnabled = Not _busy AndAlso Core.SessionManager.IsLoggedIn
        btnTogglePassword.IsEnabled = Not _busy AndAlso IsPasswordMode()
        btnGeneratePassword.IsEnabled = Not _busy AndAlso IsPasswordMode()

        Dim encryptReason As String = ConversionReason(False)
        Dim decryptReason As String = ConversionReason(True)
        Dim canEncrypt = encryptReason Is Nothing
        Dim canDecrypt = decryptReason Is Nothing
        ' While _busy is set, both reasons are non-null, so this is false and the zone shows its
        ' not-ready style next to the running badge.
        Dim hasAnySelection = canEncrypt OrElse canDecrypt

        btnEncrypt.IsEnabled = canEncrypt
        btnDecrypt.IsEnabled = canDecrypt
        btnCopy.IsEnabled = Not _busy AndAlso Output.Text.Length > 0
        ' Reuse follows the copy condition, because both need a non-empty result.
        btnReuse.IsEnabled = btnCopy.IsEnabled
        btnClear.IsEnabled = Not _busy AndAlso (Input.Text.Length > 0 OrElse
                                                    Output.Text.Length > 0 OrElse
                                                    Password.Password.Length > 0)

        bdOperationZone.Style = TryCast(
            FindResource(If(hasAnySelection, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")),
            Style)

        OperationBadge.Text = If(_busy, "LÄUFT", If(hasAnySelection, "BEREIT", "OFFEN"))
        OperationBadge.Foreground = TryCast(
            FindResource(If(hasAnySelection, "BrushTextPrimary", "BrushTextSecondary")),
            Media.Brush)

        If _busy Then
            OperationStatus.Text = If(_decrypting,
                                      "Text wird entschlüsselt …",
                                      "Text wird verschlüsselt …")
        ElseIf canEncrypt AndAlso canDecrypt Then
            OperationStatus.Text = "Bereit zum Verschlüsseln oder Entschlüsseln."
        ElseIf canDecrypt Then
            OperationStatus.Text = "Bereit zum Entschlüsseln."
        ElseIf canEncrypt Then
            OperationStatus.Text = "Bereit zum Verschlüsseln."
        Else
            ' When neither direction can start, shows the reason for the direction the input looks
            ' like. Input starting with "HQC1:" gets the decrypt reason; anything else gets the
            ' encrypt reason.
            OperationStatus.Text = If(Input.Text.Trim().StartsWith("HQC1:", StringComparison.Ordinal),
                                      decryptReason,
                                      encryptReason)
        End If
    End Sub

    ''' <summary>
    ''' Clipboard failures are shown in the status line instead of propagating out of the click
    ''' handler.
    ''' </summary>
    Private Sub CopyClick(sender As Object, e As RoutedEventArgs)
        Try
            If Output.Text.Length > 0 Then
                Core.QuickCryptClipboardService.SetPrivateText(Output.Text)
                Status.Text = "Ergebnis kopiert."
            End If
        Catch ex As Exception
            Status.Text = "Zwischenablage ist nicht verfügbar: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Moves the result into the input, so it can be converted again.
    ''' </summary>
    Private Sub ReuseClick(sender As Object, e As RoutedEventArgs)
        Input.Text = Output.Text
        Output.Clear()
    End Sub

    ''' <summary>
    ''' The plain-text view is reset before the password is cleared, so no visible copy survives.
    ''' </summary>
    Private Sub ClearClick(sender As Object, e As RoutedEventArgs)
        Input.Clear()
        Output.Clear()
        SetPasswordVisibility(False, False)
        Password.Clear()
        Status.Text = "Eingabe, Ergebnis und Passwort geleert."
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Looks the footer up by name and returns if it is absent. It prefers the entry assembly and
    ''' falls back to the executing one when there is none.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim footerVersion As TextBlock = TryCast(FindName("txtFooterVersion"), TextBlock)
        If footerVersion Is Nothing Then Return

        Dim assembly = Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then assembly = Reflection.Assembly.GetExecutingAssembly()

        Dim version As Version = assembly.GetName().Version
        footerVersion.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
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

    Private Async Sub EncryptClick(sender As Object, e As RoutedEventArgs)
        Await ConvertAsync(False)
    End Sub

    Private Async Sub DecryptClick(sender As Object, e As RoutedEventArgs)
        Await ConvertAsync(True)
    End Sub

    ''' <summary>
    ''' Runs in order: guard, validate, mark busy and disable Body, clear the output, then capture
    ''' the generation and login state. Only after that does it convert, and it checks the context
    ''' again before publishing. The Finally block restores the idle state on every path, including
    ''' the early Return after the stale-result check.
    ''' </summary>
    Private Async Function ConvertAsync(decrypt As Boolean) As Task

        If _busy Then
            Return
        End If

        Dim reason As String = ConversionReason(decrypt)
        If reason IsNot Nothing Then
            Status.Text = reason
            UpdateUiState()
            Return
        End If
        ' Set before UpdateUiState, so the busy text names the right direction.
        _decrypting = decrypt
        _busy = True
        UpdateUiState()

        Body.IsEnabled = False

        Output.Clear()
        ' Captured before the first Await for comparison once the conversion finishes.
        Dim generation = _generation
        Dim wasLoggedIn = Core.SessionManager.IsLoggedIn

        Try
            If Core.QuickCryptProfileService.IsCriticalOperationActive() Then
                Throw New InvalidOperationException("Bitte den laufenden Vorgang abschließen lassen.")
            End If
            ' Without a login, no profile is read. An empty payload is used and no session stamp
            ' is taken, so the stamp check later is skipped.
            Dim stamp = If(wasLoggedIn, New Core.QuickCryptSessionStamp(), Nothing)
            Using snapshot = If(wasLoggedIn,
                               Core.QuickCryptProfileService.ReadSnapshot(),
                               New Models.QuickCryptSnapshot() With {.Data = New Models.QuickCryptProfilePayload()})
                Dim result As String
                Dim rememberedKeyId As String = Nothing
                ' The password is copied before any UI change; this local is set to Nothing after
                ' the conversion.
                Dim passwordSnapshot As String = If(IsPasswordMode(), Password.Password, Nothing)
                ' Hides the plain-text password for the duration of the operation.
                SetPasswordVisibility(False, False)
                Status.Text = "Text wird verarbeitet …"
                If decrypt Then
                    Dim packet = Core.QuickCryptCryptoService.Parse(Input.Text, "HQC1:")
                    Dim decryptSelectedKey = TryCast(Keys.SelectedItem, Models.QuickCryptKeyInfo)
                    Dim selectedKeyId = If(decryptSelectedKey?.KeyId, String.Empty)
                    ' Password mode, or a packet whose Mode is 1, takes the password path, and no
                    ' profile data is passed to DecryptAsync. Otherwise RequiresPassword decides
                    ' whether the selected key needs its own password. A missing password switches
                    ' to password mode and aborts through the catch.
                    Dim addressedToPasswordEnvelope = IsPasswordMode() OrElse packet.Mode = 1
                    If (addressedToPasswordEnvelope OrElse Core.QuickCryptCryptoService.RequiresPassword(packet, snapshot.Data, selectedKeyId)) AndAlso
                        String.IsNullOrEmpty(passwordSnapshot) Then
                        rbPassword.IsChecked = True
                        Throw New ArgumentException("Bitte das Passwort für diesen Text eingeben. Bei einem QuickKey ist das sein eigenes QuickKey-Passwort.")
                    End If
                    result = Await Core.QuickCryptCryptoService.DecryptAsync(
                        Input.Text,
                        If(addressedToPasswordEnvelope, Nothing, snapshot.Data),
                        passwordSnapshot,
                        "HQC1:",
                        selectedKeyId)
                Else
                    ' Password mode passes Nothing as the key. In QuickKey mode, Single throws
                    ' unless exactly one snapshot key matches the id, and that error becomes
                    ' status text.
                    Dim keyPayload As Models.QuickCryptKeyPayload = Nothing
                    If Not IsPasswordMode() Then
                        Dim selected = TryCast(Keys.SelectedItem, Models.QuickCryptKeyInfo)
                        If selected Is Nothing Then Throw New ArgumentException("Bitte einen QuickKey auswählen oder den Passwortmodus verwenden.")
                        keyPayload = snapshot.Data.Keys.Single(Function(k) k.KeyId = selected.KeyId)
                        rememberedKeyId = keyPayload.KeyId
                    End If
                    result = Await Core.QuickCryptCryptoService.EncryptAsync(
                        Input.Text, keyPayload, passwordSnapshot, snapshot.Data.Settings, "HQC1:")
                End If
                ' Wurde während der Argon2-Berechnung gewechselt, auf ein anderes Profil umgeschaltet oder
                ' die Maske zwischenzeitlich geschlossen, wird das fertige Ergebnis sicher verworfen.
                passwordSnapshot = Nothing
                If (stamp IsNot Nothing AndAlso Not stamp.IsCurrent()) OrElse
                    wasLoggedIn <> Core.SessionManager.IsLoggedIn OrElse
                    generation <> _generation OrElse
                    Not IsLoaded OrElse
                    Core.QuickCryptProfileService.IsCriticalOperationActive() Then
                    Return
                End If
                Output.Text = result
                Status.Text = If(decrypt, "Text entschlüsselt.", "Text verschlüsselt.")
                ' Remembered only for encryption with a QuickKey, and only after the result was
                ' published.
                If rememberedKeyId IsNot Nothing Then Core.QuickCryptProfileService.RememberKey(rememberedKeyId)
            End Using
        Catch ex As Exception
            ' Error text is suppressed if the view was cleared or unloaded meanwhile.
            If generation = _generation AndAlso IsLoaded Then
                Status.Text = Core.QuickCryptCryptoService.FriendlyError(ex)
            End If
        Finally
            SetPasswordVisibility(False, False)
            Body.IsEnabled = True
            _busy = False
            UpdateUiState()
        End Try
    End Function
End Class

End Namespace
