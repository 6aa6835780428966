' Manages the quick keys stored in the signed-in profile: it lists them, creates one from a
' password, renames, deletes, and exports or imports a single key as a password-protected .hqk
' file. Readiness is decided by reason functions that return Nothing when an action may run and a
' user message otherwise, and UpdateUiState turns those reasons into button states and status
' zones. _busy blocks re-entry, and _generation rises whenever sensitive state is cleared. Async
' work and modal dialogs capture the generation and a session stamp first, and recheck both before
' touching the profile or disk.
Option Strict On
Option Explicit On

Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Namespace Views
Partial Public Class QuickKeyManagementView

    ''' <summary>
    ''' Chooses which exchange form is open. While it is not None, BeginExchange has hidden
    ''' RenameSection and the manage area shows exchange buttons; CloseExchange sets it back to None
    ''' and shows the rename section again.
    ''' </summary>
    Private Enum ExchangeMode
        None
        ExportKey
        ImportKey
    End Enum

    ''' <summary>
    ''' Records which password pair the generator slider was opened for, so
    ''' PasswordGenerator_PasswordSelected knows where to put a chosen password. None makes that
    ''' handler ignore the password.
    ''' </summary>
    Private Enum GeneratorDestination
        None
        NewQuickKey
        ExportTransport
    End Enum

    ' Der Profilzustand wird synchron gelesen; laufende Operationen dürfen nicht abgebrochen werden, $heimdallWarnung
    ' sonst könnten Schlüssel verschwinden oder Dateien teilweise entstehen. $heimdallKernentscheidung
    Private _busy As Boolean, _uiReady As Boolean, _profileAvailable As Boolean, _generation As Integer,
        _storedQuickKeyTotal As Integer, _exchangeMode As ExchangeMode, _exchangeKeyId As String, _importFilePath As String,
        _busyAction As String
    ' Das Austauschformular faehrt innerhalb der bestehenden ScrollViewer-Hoehe von unten ein. $heimdallKernentscheidung
    Private _exchangeAnimationVersion As Integer
    ''' <summary>
    ''' Holds the button that opened the help slider so focus can return to it when the slider
    ''' closes. It is Nothing when the sender was not a Button.
    ''' </summary>
    Private _lastHelpButton As Button
    ' Der Generator darf nur ein bekanntes Auswahlziel fuellen. $heimdallWarnung
    Private _generatorDestination As GeneratorDestination, _generatorGeneration As Integer,
        _generatorExportKeyId As String
    ''' <summary>
    ''' Each flag is True while the plain-text TextBox of its pair is shown instead of the
    ''' PasswordBox. The toggle handlers flip these flags, and PasswordGenerator_Closed reads them
    ''' to decide which of the two controls receives focus.
    ''' </summary>
    Private _showKeyPassword As Boolean, _showKeyPasswordConfirm As Boolean,
        _showTransportPassword As Boolean, _showTransportConfirm As Boolean
    ''' <summary>
    ''' Re-entrancy guard set while code writes a password field itself. Without it,
    ''' visibleText.Clear() in SetFieldVisibility would raise TextChanged, and SyncVisiblePassword
    ''' would copy the empty text into the PasswordBox and wipe the password.
    ''' </summary>
    Private _syncingPasswordVisibility As Boolean

    ''' <summary>
    ''' Shared by the four help buttons: it remembers the clicked button and shows the help slider
    ''' for the given relative JSON path.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        QuickKeyManagementHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub StoredKeysHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickKeys/GespeicherteQuickKeys.json")
    End Sub

    Private Sub ExchangeHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickKeys/ImportExportUndTransportpasswort.json")
    End Sub

    Private Sub ManageHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickKeys/UmbenennenUndLoeschen.json")
    End Sub

    Private Sub CreateHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickKeys/QuickKeyErstellen.json")
    End Sub

    ''' <summary>
    ''' Returns focus to the help button that opened the slider, if one was recorded.
    ''' </summary>
    Private Sub QuickKeyManagementHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then _lastHelpButton.Focus()
    End Sub

    ''' <summary>
    ''' Uses the same condition as btnGenerateKeyPassword.IsEnabled, so a stale click cannot open
    ''' the generator. _generatorGeneration is captured so that a selection arriving after
    ''' ClearSensitive can be discarded.
    ''' </summary>
    Private Sub GenerateKeyPassword_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Das QuickKey-Passwort wird vor der Verwendung bewusst festgelegt; das Generatorpasswort selbst wird nicht gespeichert. $heimdallWarnung
        If AvailabilityReason() Is Nothing AndAlso _storedQuickKeyTotal < 8 Then
            _generatorDestination = GeneratorDestination.NewQuickKey
            _generatorGeneration = _generation
            _generatorExportKeyId = Nothing
            QuickKeyManagementPasswordGeneratorSlider.ShowGenerator()
        End If
    End Sub

    ''' <summary>
    ''' The generator is only offered while an export is open and the selected key is the one that
    ''' export was started for. The export key id is stored so the selection can be checked again
    ''' when a password comes back.
    ''' </summary>
    Private Sub GenerateTransportPassword_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If AvailabilityReason() Is Nothing AndAlso _exchangeMode = ExchangeMode.ExportKey Then
            Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
            If selected IsNot Nothing AndAlso selected.KeyId = _exchangeKeyId Then
                ' Das Transportpasswort ist ein eigenes Geheimnis und bekommt dieselbe Passworthilfe. $heimdallWarnung
                _generatorDestination = GeneratorDestination.ExportTransport
                _generatorGeneration = _generation
                _generatorExportKeyId = _exchangeKeyId
                QuickKeyManagementPasswordGeneratorSlider.ShowGenerator()
            End If
        End If
    End Sub

    Private Sub PasswordGenerator_PasswordSelected(sender As Object, e As PasswordSelectedEventArgs)
        ' Drops the password if the view became unavailable or the generation moved on. For
        ' example, opening at generation 3 and a session end raising it to 4 makes 3 <> 4, so
        ' nothing is filled in.
        If AvailabilityReason() IsNot Nothing OrElse _generatorGeneration <> _generation Then Return

        Select Case _generatorDestination
            Case GeneratorDestination.NewQuickKey
                ' The slot count is checked again because keys may have changed while the
                ' generator was open.
                If _storedQuickKeyTotal >= 8 Then Return
                ' An over-long password is rejected with a status message rather than being
                ' assigned, so both fields keep their previous content.
                If e.Password.Length > KeyPassword.MaxLength Then
                    Status.Text = "Das erzeugte QuickKey-Passwort überschreitet 1024 Zeichen."
                    Return
                End If
                ' Both fields are switched to masked mode first; this clears their plain-text
                ' boxes, so the generated password ends up only in the PasswordBoxes.
                SetKeyPasswordVisibility(False)
                SetKeyPasswordConfirmVisibility(False)
                KeyPassword.Password = e.Password
                KeyPasswordConfirm.Password = e.Password
                Status.Text = "Generiertes QuickKey-Passwort in beide Felder übernommen."
            Case GeneratorDestination.ExportTransport
                ' The export must still be bound to the key the generator was opened for, and that
                ' key must still be selected. Otherwise the password is dropped rather than
                ' attached to a different export.
                If _exchangeMode <> ExchangeMode.ExportKey OrElse
                   Not String.Equals(_exchangeKeyId, _generatorExportKeyId, StringComparison.Ordinal) Then Return
                Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
                If selected Is Nothing OrElse selected.KeyId <> _generatorExportKeyId Then Return
                SetTransportPasswordVisibility(False)
                SetTransportConfirmVisibility(False)
                TransportPassword.Password = e.Password
                TransportConfirm.Password = e.Password
                Status.Text = "Generiertes Transportpasswort für den Export übernommen."
            Case Else
                Return
        End Select

        UpdateUiState()
    End Sub

    Private Sub PasswordGenerator_Closed(sender As Object, e As System.EventArgs)
        ' Der Ruecksprung folgt dem Feld, das den Generator ausgeloest hat. $heimdallKernentscheidung
        Dim destination = _generatorDestination
        ' The destination is reset before any early return, so a late PasswordSelected falls
        ' through to Case Else and fills nothing.
        _generatorDestination = GeneratorDestination.None
        _generatorExportKeyId = Nothing
        ' Focus is not moved when the view is unloaded or an operation holds _busy.
        If Not IsLoaded OrElse _busy Then Return

        If destination = GeneratorDestination.NewQuickKey Then
            If _showKeyPassword Then
                KeyPasswordVisible.Focus()
            Else
                KeyPassword.Focus()
            End If
        ElseIf destination = GeneratorDestination.ExportTransport AndAlso _exchangeMode = ExchangeMode.ExportKey Then
            If _showTransportPassword Then
                TransportPasswordVisible.Focus()
            Else
                TransportPassword.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each toggle inverts its own flag and passes True, so focus moves to whichever control of the
    ''' pair becomes visible.
    ''' </summary>
    Private Sub ToggleKeyPassword_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetKeyPasswordVisibility(Not _showKeyPassword, True)
    End Sub

    Private Sub ToggleKeyPasswordConfirm_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetKeyPasswordConfirmVisibility(Not _showKeyPasswordConfirm, True)
    End Sub

    Private Sub ToggleTransportPassword_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetTransportPasswordVisibility(Not _showTransportPassword, True)
    End Sub

    Private Sub ToggleTransportConfirm_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SetTransportConfirmVisibility(Not _showTransportConfirm, True)
    End Sub

    ' Beide Felder enthalten dasselbe Geheimnis; nur ihre Darstellung unterscheidet sich. $heimdallWarnung
    Private Sub SetKeyPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        ' Der QuickKey-Passwortzustand bleibt unabhängig vom Austauschbereich erhalten. $heimdallKernentscheidung
        _showKeyPassword = showPlainText
        SetFieldVisibility(KeyPassword, KeyPasswordVisible, btnToggleKeyPassword, showPlainText, focusField)
    End Sub

    ''' <summary>
    ''' Same mechanism as SetKeyPasswordVisibility, applied to the confirmation pair of a new quick
    ''' key.
    ''' </summary>
    Private Sub SetKeyPasswordConfirmVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        _showKeyPasswordConfirm = showPlainText
        SetFieldVisibility(KeyPasswordConfirm, KeyPasswordConfirmVisible, btnToggleKeyPasswordConfirm,
                           showPlainText, focusField)
    End Sub

    ''' <summary>
    ''' Same mechanism for the transport password pair of the exchange form.
    ''' </summary>
    Private Sub SetTransportPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        _showTransportPassword = showPlainText
        SetFieldVisibility(TransportPassword, TransportPasswordVisible, btnToggleTransportPassword,
                           showPlainText, focusField)
    End Sub

    Private Sub SetTransportConfirmVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        _showTransportConfirm = showPlainText
        SetFieldVisibility(TransportConfirm, TransportConfirmVisible, btnToggleTransportConfirm,
                           showPlainText, focusField)
    End Sub

    ''' <summary>
    ''' Showing copies the PasswordBox value into the TextBox, collapses the PasswordBox and, when
    ''' asked, puts the caret at the end. Hiding collapses and clears the TextBox and shows the
    ''' PasswordBox. Nothing happens if any of the three controls is Nothing.
    ''' </summary>
    Private Sub SetFieldVisibility(passwordBox As PasswordBox, visibleText As TextBox, toggleButton As Button,
                                   showPlainText As Boolean, focusField As Boolean)
        If passwordBox Is Nothing OrElse visibleText Is Nothing OrElse toggleButton Is Nothing Then Return

        ' Set before any control is written, and reset in Finally so an exception cannot leave
        ' SyncVisiblePassword permanently disabled.
        _syncingPasswordVisibility = True
        Try
            If showPlainText Then
                visibleText.Text = passwordBox.Password
                passwordBox.Visibility = Visibility.Collapsed
                visibleText.Visibility = Visibility.Visible
                toggleButton.Content = "Verbergen"
                If focusField Then
                    visibleText.CaretIndex = visibleText.Text.Length
                    visibleText.Focus()
                End If
            Else
                visibleText.Visibility = Visibility.Collapsed
                passwordBox.Visibility = Visibility.Visible
                visibleText.Clear()
                toggleButton.Content = "Anzeigen"
                If focusField Then passwordBox.Focus()
            End If
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies text typed in a visible TextBox into its PasswordBox. CreateReason and ExchangeReason
    ''' read only .Password, so without this step edits made in plain-text mode would not count.
    ''' </summary>
    Private Sub SyncVisiblePassword(visibleText As TextBox, passwordBox As PasswordBox)
        ' Die Sichtfelder ersetzen nur die Darstellung der PasswordBox und halten den Passwortwert identisch. $heimdallKernentscheidung
        If _syncingPasswordVisibility OrElse visibleText Is Nothing OrElse passwordBox Is Nothing Then Return

        _syncingPasswordVisibility = True
        Try
            ' Setting Password raises PasswordChanged, which calls UpdateUiState, so readiness
            ' follows edits made in plain-text mode.
            passwordBox.Password = visibleText.Text
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    Private Sub KeyPasswordVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        SyncVisiblePassword(KeyPasswordVisible, KeyPassword)
    End Sub

    Private Sub KeyPasswordConfirmVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        SyncVisiblePassword(KeyPasswordConfirmVisible, KeyPasswordConfirm)
    End Sub

    Private Sub TransportPasswordVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        SyncVisiblePassword(TransportPasswordVisible, TransportPassword)
    End Sub

    Private Sub TransportConfirmVisible_TextChanged(sender As Object, e As TextChangedEventArgs)
        SyncVisiblePassword(TransportConfirmVisible, TransportConfirm)
    End Sub

    ''' <summary>
    ''' _uiReady is set only after InitializeComponent. Until then, KeyChanged and UpdateUiState
    ''' return early if XAML loading raises their events. The key list itself is filled later, in
    ''' OnLoaded.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _uiReady = True
        ApplyToolTips()
        UpdateFooterVersion()
        UpdateUiState()
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        ' The session subscription lives only between Loaded and Unloaded, so an unloaded view
        ' keeps no handler on SessionManager. Each load reads the keys again.
        AddHandler SessionManager.SessionEnding, AddressOf SessionEnded
        RefreshKeys()
    End Sub

    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnded
        ' Leaving the view wipes passwords, the selection state and the key list, just as a
        ' session end does.
        ClearSensitive()
    End Sub

    Private Sub SessionEnded(reason As SessionEndReason)
        ' Dispatcher.Invoke runs ClearSensitive on the view's dispatcher thread, where its
        ' controls may be accessed, and blocks the caller until it finishes.
        Dispatcher.Invoke(Sub() ClearSensitive())
    End Sub

    ''' <summary>
    ''' Raising _generation makes every async operation and pending generator selection that
    ''' captured the old value treat itself as stale. Setting _profileAvailable to False and the
    ''' count to 0 keeps AvailabilityReason non-Nothing until RefreshKeys succeeds again.
    ''' </summary>
    Private Sub ClearSensitive()
        _generation += 1
        _profileAvailable = False
        _storedQuickKeyTotal = 0
        _generatorDestination = GeneratorDestination.None
        _generatorExportKeyId = Nothing
        ' The generator slider is collapsed directly, and its destination has already been cleared
        ' above, so a password it still delivers is ignored.
        QuickKeyManagementPasswordGeneratorSlider.Visibility = Visibility.Collapsed
        CloseExchange()
        SetKeyPasswordVisibility(False)
        SetKeyPasswordConfirmVisibility(False)
        KeyPassword.Clear()
        KeyPasswordConfirm.Clear()
        KeyName.Clear()
        RenameName.Clear()
        Keys.ItemsSource = Nothing
        KeyCount.Text = "0 von 8 QuickKeys belegt."
        Status.Text = "Bitte ein Profil anmelden, um QuickKeys zu verwalten."
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from a fresh snapshot as new QuickCryptKeyInfo items holding only KeyId
    ''' and DisplayName, then reselects by id. An explicit selectedKeyId wins over the current
    ''' selection; after a rename, RefreshKeys(id) selects the renamed entry again. On any exception
    ''' the profile is marked unavailable and the list is emptied, so every action reports a login
    ''' reason.
    ''' </summary>
    Private Sub RefreshKeys(Optional selectedKeyId As String = Nothing)
        Try
            ' Captured before ItemsSource is replaced, because replacing the source drops the
            ' current selection.
            Dim previous = If(selectedKeyId, TryCast(Keys.SelectedItem, QuickCryptKeyInfo)?.KeyId)
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                _storedQuickKeyTotal = snapshot.Data.Keys.Count
                _profileAvailable = True
                Keys.ItemsSource = snapshot.Data.Keys _
                    .Select(Function(k) New QuickCryptKeyInfo With {
                        .KeyId = k.KeyId,
                        .DisplayName = k.DisplayName
                    }) _
                    .ToList()
                If Not String.IsNullOrEmpty(previous) Then
                    ' If no entry has the remembered id, as after a delete, FirstOrDefault yields
                    ' Nothing and the list ends up with no selection.
                    Keys.SelectedItem = Keys.Items.Cast(Of QuickCryptKeyInfo)() _
                        .FirstOrDefault(Function(k) k.KeyId = previous)
                End If
                KeyCount.Text = $"{_storedQuickKeyTotal} von 8 QuickKeys belegt."
                Status.Text = "QuickKeys geladen."
            End Using
        Catch ex As Exception
            _profileAvailable = False
            _storedQuickKeyTotal = 0
            Keys.ItemsSource = Nothing
            KeyCount.Text = "QuickKeys konnten nicht geladen werden."
            Status.Text = ex.Message
        End Try
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Throws ArgumentException with a user message instead of returning Nothing. The click
    ''' handlers catch it and show the message in Status.
    ''' </summary>
    Private Function SelectedKey() As QuickCryptKeyInfo
        Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
        If selected Is Nothing Then Throw New ArgumentException("Bitte einen QuickKey auswählen.")
        Return selected
    End Function

    ''' <summary>
    ''' Mirrors the selected name into the rename box. An open export is bound to _exchangeKeyId, so
    ''' any other selection, including none, closes it and discards its transport passwords.
    ''' </summary>
    Private Sub KeyChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _uiReady Then Return
        Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
        RenameName.Text = If(selected?.DisplayName, String.Empty)
        If _exchangeMode = ExchangeMode.ExportKey AndAlso
           (selected Is Nothing OrElse Not String.Equals(selected.KeyId, _exchangeKeyId, StringComparison.Ordinal)) Then
            ' Der Exportvorgang ist an genau eine Schluesselkopie gebunden; ein anderer Datensatz
            ' wuerde die Uebertragung stillschweigend veraendern. $heimdallWarnung
            CloseExchange()
            Status.Text = "Export abgebrochen, weil sich die Key-Auswahl geändert hat."
        End If
        UpdateUiState()
    End Sub

    Private Sub InputsChanged(sender As Object, e As TextChangedEventArgs)
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Typing in a transport field clears the exchange error. This is skipped while busy because
    ''' ExportAsync and ImportAsync clear these fields in Finally before SetBusy(False); the
    ''' PasswordChanged raised then must not erase the error their catch has just shown.
    ''' </summary>
    Private Sub PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _uiReady AndAlso Not _busy Then
            If sender Is TransportPassword OrElse sender Is TransportConfirm Then
                ' Nur der interne Austauschbereich wird veraendert, nicht der ausgewaehlte Key
                ' oder die Namenseingabe neuer QuickKeys. $heimdallKernentscheidung
                SetExchangeError(Nothing)
            End If
        End If
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned: profile or login, then a
    ''' critical operation inside the profile service, then this view's own _busy. Nothing means the
    ''' view may act.
    ''' </summary>
    Private Function AvailabilityReason() As String
        If Not _profileAvailable OrElse Not SessionManager.IsLoggedIn Then Return "Bitte ein Profil anmelden."
        If QuickCryptProfileService.IsCriticalOperationActive() Then
            Return "Bitte den laufenden Vorgang abschließen lassen."
        End If
        If _busy Then Return "Ein Vorgang läuft …"
        Return Nothing
    End Function

    ''' <summary>
    ''' A null name counts as empty, and the length is measured after trimming, so "  Work  " counts
    ''' as 4 characters. Names of 1 to 80 characters pass.
    ''' </summary>
    Private Shared Function NameReason(name As String) As String
        Dim trimmed = If(name, String.Empty).Trim()
        If trimmed.Length = 0 Then Return "Bitte einen Namen eingeben."
        If trimmed.Length > 80 Then Return "Der Name darf höchstens 80 Zeichen enthalten."
        Return Nothing
    End Function

    ''' <summary>
    ''' The first failing rule supplies the message shown in the create zone, so the order sets what
    ''' the user sees. A whitespace-only password is refused, while the confirmation only needs to
    ''' be non-empty before the case-sensitive equality check.
    ''' </summary>
    Private Function CreateReason() As String
        Dim reason = AvailabilityReason()
        If reason IsNot Nothing Then Return reason
        If _storedQuickKeyTotal >= 8 Then Return "Alle acht QuickKey-Plätze sind belegt."
        reason = NameReason(KeyName.Text)
        If reason IsNot Nothing Then Return reason
        If String.IsNullOrWhiteSpace(KeyPassword.Password) Then Return "Bitte ein QuickKey-Passwort eingeben."
        If String.IsNullOrEmpty(KeyPasswordConfirm.Password) Then Return "Bitte das QuickKey-Passwort wiederholen."
        If KeyPassword.Password <> KeyPasswordConfirm.Password Then Return "Die QuickKey-Passwörter stimmen nicht überein."
        Return Nothing
    End Function

    ''' <summary>
    ''' The trimmed new name must differ from the current DisplayName. The comparison is
    ''' case-sensitive, so changing "work" to "Work" counts as a new name.
    ''' </summary>
    Private Function RenameReason() As String
        Dim reason = AvailabilityReason()
        If reason IsNot Nothing Then Return reason
        Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
        If selected Is Nothing Then Return "Bitte einen QuickKey auswählen."
        reason = NameReason(RenameName.Text)
        If reason IsNot Nothing Then Return reason
        If RenameName.Text.Trim() = selected.DisplayName Then Return "Bitte einen neuen Namen eingeben."
        Return Nothing
    End Function

    ''' <summary>
    ''' An export needs the selection to still match its bound key. An import needs a free slot and
    ''' a chosen file but no selection. Only the export form has a confirmation field, so the
    ''' equality check applies to exports alone.
    ''' </summary>
    Private Function ExchangeReason() As String
        Dim reason = AvailabilityReason()
        If reason IsNot Nothing Then Return reason
        If _exchangeMode = ExchangeMode.None Then Return "Bitte Importieren oder Exportieren wählen."
        If _exchangeMode = ExchangeMode.ExportKey Then
            Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
            If selected Is Nothing OrElse selected.KeyId <> _exchangeKeyId Then Return "Bitte den zu exportierenden QuickKey auswählen."
        Else
            If _storedQuickKeyTotal >= 8 Then _
                Return "Alle acht QuickKey-Plätze sind belegt. Bitte einen Platz freigeben."
            If String.IsNullOrEmpty(_importFilePath) Then Return "Bitte eine QuickKey-Datei auswählen."
        End If
        If String.IsNullOrWhiteSpace(TransportPassword.Password) Then Return "Bitte ein Transportpasswort eingeben."
        If _exchangeMode = ExchangeMode.ExportKey Then
            If String.IsNullOrEmpty(TransportConfirm.Password) Then Return "Bitte das Transportpasswort wiederholen."
            If TransportPassword.Password <> TransportConfirm.Password Then Return "Die Transportpasswörter stimmen nicht überein."
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Central refresh of enabled states and zone texts, called after every state change. It
    ''' returns early until the constructor has set _uiReady.
    ''' </summary>
    Private Sub UpdateUiState()
        If Not _uiReady Then Return
        Dim available = AvailabilityReason() Is Nothing
        Dim selected = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
        ' Keeps the generator button consistent with the checks in GenerateKeyPassword_Click and
        ' PasswordGenerator_PasswordSelected.
        btnGenerateKeyPassword.IsEnabled = available AndAlso _storedQuickKeyTotal < 8
        ' Der Transportgenerator erscheint erst, wenn der Exportbereich den passenden Schlüssel erwartet. $heimdallKernentscheidung
        btnGenerateTransportPassword.Visibility = If(_exchangeMode = ExchangeMode.ExportKey,
                                                     Visibility.Visible,
                                                     Visibility.Collapsed)
        ' Visible for every export, but enabled only while the selection still matches the key the
        ' export is bound to.
        btnGenerateTransportPassword.IsEnabled = available AndAlso
                                                 _exchangeMode = ExchangeMode.ExportKey AndAlso
                                                 selected IsNot Nothing AndAlso selected.KeyId = _exchangeKeyId
        btnImport.IsEnabled = available
        btnExport.IsEnabled = available AndAlso selected IsNot Nothing
        btnDelete.IsEnabled = available AndAlso selected IsNot Nothing
        RenameName.IsEnabled = available AndAlso selected IsNot Nothing

        ' The create zone shows its running text only while _busyAction is "create". During any
        ' other busy action it shows the reason, which is then the busy message from
        ' AvailabilityReason.
        Dim reason = CreateReason()
        SetStartZone(bdCreateZone, CreateStatus, CreateBadge, reason, "Bereit zum Erstellen",
                     _busy AndAlso _busyAction = "create", "QuickKey wird erstellt …")
        btnCreate.IsEnabled = reason Is Nothing

        reason = RenameReason()
        btnRename.IsEnabled = reason Is Nothing
        ' The manage area shows either the rename buttons or the exchange buttons, never both,
        ' depending on whether an exchange form is open.
        Dim exchangeActive = _exchangeMode <> ExchangeMode.None
        ManageButtons.Visibility = If(exchangeActive, Visibility.Collapsed, Visibility.Visible)
        ExchangeButtons.Visibility = If(exchangeActive, Visibility.Visible, Visibility.Collapsed)
        If exchangeActive Then
            reason = ExchangeReason()
            ManageOperationTitle.Text = If(_exchangeMode = ExchangeMode.ExportKey,
                                           "QuickKey exportieren", "QuickKey importieren")
            SetStartZone(bdManageZone, ManageStatus, ManageBadge, reason,
                         If(_exchangeMode = ExchangeMode.ExportKey, "Bereit zum Exportieren", "Bereit zum Importieren"),
                         _busy AndAlso (_busyAction = "export" OrElse _busyAction = "import"),
                         If(_busyAction = "export", "QuickKey wird exportiert …", "QuickKey wird importiert …"))
            btnExchangeConfirm.IsEnabled = reason Is Nothing
        Else
            ManageOperationTitle.Text = "QuickKey umbenennen"
            ' Without an open exchange, the zone reflects RenameReason and the exchange confirm
            ' button stays disabled.
            SetStartZone(bdManageZone, ManageStatus, ManageBadge, reason, "Bereit zum Umbenennen")
            btnExchangeConfirm.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Running takes precedence, and ready requires both no reason and not running. While a create
    ''' runs, reason is "Ein Vorgang läuft …" and running is True, so the zone shows runningText
    ''' with badge LÄUFT on the not-ready style.
    ''' </summary>
    Private Sub SetStartZone(zone As Border, message As TextBlock, badge As TextBlock, reason As String,
                             readyText As String, Optional running As Boolean = False,
                             Optional runningText As String = Nothing)
        Dim ready = reason Is Nothing AndAlso Not running
        zone.Style = TryCast(FindResource(If(ready, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        message.Text = If(running, runningText, If(ready, readyText, reason))
        badge.Text = If(running, "LÄUFT", If(ready, "BEREIT", "OFFEN"))
        badge.Foreground = TryCast(FindResource(If(ready, "BrushTextPrimary", "BrushTextSecondary")), Brush)
    End Sub

    ''' <summary>
    ''' Disables the whole Body while busy, and keeps the action name only while busy so the zones
    ''' can pick the right running text.
    ''' </summary>
    Private Sub SetBusy(value As Boolean, Optional action As String = Nothing)
        _busy = value
        _busyAction = If(value, action, Nothing)
        Body.IsEnabled = Not value
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Turns a reason into an ArgumentException, so each click handler rechecks readiness at click
    ''' time and reports failures through its one catch block.
    ''' </summary>
    Private Sub RequireReady(reason As String)
        If reason IsNot Nothing Then Throw New ArgumentException(reason)
    End Sub

    ''' <summary>
    ''' Readiness is checked again even though the button was enabled, because state may have
    ''' changed. The open exchange is closed before renaming, and the refresh reselects the renamed
    ''' key.
    ''' </summary>
    Private Sub RenameClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Try
            RequireReady(RenameReason())
            Dim selected = SelectedKey()
            CloseExchange()
            QuickCryptProfileService.RenameKey(selected.KeyId, RenameName.Text)
            RefreshKeys(selected.KeyId)
            Status.Text = "QuickKey umbenannt. Schlüssel und Passwort bleiben erhalten."
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    Private Sub DeleteClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Try
            RequireReady(AvailabilityReason())
            Dim selected = SelectedKey()
            ' Der QuickKey ist nur ein Komfortzugang; das Löschen nimmt keinem Text den QuickKey-Passwortzugang. $heimdallKernentscheidung
            ' Der Sitzungszustand wird vor dem modalen Dialog gemerkt und danach erneut geprüft.
            Dim stamp As New QuickCryptSessionStamp()
            If HeimdallDialogService.ShowQuestion("QuickKey löschen",
                                                 $"QuickKey '{selected.DisplayName}' aus dem Profil löschen? Für seine Texte benötigst du anschließend das QuickKey-Passwort oder eine weitere Schlüsselkopie.",
                                                 HeimdallDialogButtons.YesNo, Nothing, False
                                                 ) <> HeimdallDialogResult.Yes Then Return
            ' A changed session after the dialog stops the delete silently, even when the answer
            ' was Yes.
            If Not stamp.IsCurrent() Then Return
            CloseExchange()
            ' RefreshKeys without an id looks for the deleted key's id, finds nothing and leaves
            ' no selection.
            QuickCryptProfileService.DeleteKey(selected.KeyId)
            RefreshKeys()
            Status.Text = "QuickKey aus dem Profil gelöscht."
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' A second Export click for the already bound key only focuses the password field. Any other
    ''' click restarts the export for the current selection.
    ''' </summary>
    Private Sub ExportClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Try
            RequireReady(AvailabilityReason())
            Dim selected = SelectedKey()
            If _exchangeMode = ExchangeMode.ExportKey AndAlso _exchangeKeyId = selected.KeyId Then
                TransportPassword.Focus()
                Return
            End If
            BeginExchange(ExchangeMode.ExportKey)
            ' Set after BeginExchange, because BeginExchange calls CloseExchange, which resets
            ' _exchangeKeyId to Nothing.
            _exchangeKeyId = selected.KeyId
            ExchangeTitle.Text = "QuickKey exportieren: " & selected.DisplayName
            ExchangeHint.Text = "Das Transportpasswort schützt die .hqk-Datei. Gib Datei und Passwort über getrennte Wege weiter."
            ' The repeat row is made visible before ShowExchangePanel, because that method
            ' measures the panel's content to find its target height.
            TransportRepeatRow.Visibility = Visibility.Visible
            btnExchangeConfirm.Content = "Exportieren"
            Status.Text = "Export vorbereiten. Der ausgewählte Key bleibt bis zur Ausführung unverändert."
            UpdateUiState()
            ShowExchangePanel()
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Needs no selected key. A repeated click while the import form is open only focuses the
    ''' browse button.
    ''' </summary>
    Private Sub ImportClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Try
            RequireReady(AvailabilityReason())
            If _exchangeMode = ExchangeMode.ImportKey Then
                btnBrowseImport.Focus()
                Return
            End If
            BeginExchange(ExchangeMode.ImportKey)
            ExchangeTitle.Text = "QuickKey importieren"
            ExchangeHint.Text = "Wähle die .hqk-Datei und gib das erhaltene Transportpasswort ein."
            ImportFileRow.Visibility = Visibility.Visible
            btnExchangeConfirm.Content = "Importieren"
            Status.Text = "Import vorbereiten. Eine Key-Auswahl ist dafür nicht erforderlich."
            UpdateUiState()
            ShowExchangePanel()
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' CloseExchange runs first, so switching between import and export discards the other mode's
    ''' file path, key id and passwords.
    ''' </summary>
    Private Sub BeginExchange(mode As ExchangeMode)
        ' Import und Export sind disjunkte Operationen mit fester Oberflaeche. $heimdallKernentscheidung
        CloseExchange()
        _exchangeMode = mode
        RenameSection.Visibility = Visibility.Collapsed
    End Sub

    ' Die Weite wird an der Scrollbreite gemessen, die Endhoehe an der gerenderten Girlande. $heimdallKernentscheidung
    Private Sub ShowExchangePanel()
        _exchangeAnimationVersion += 1
        Dim showVersion = _exchangeAnimationVersion
        ' Removing any running Height animation lets the local Height values set below take
        ' effect; an active animation's value would otherwise override them.
        ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, Nothing)
        ExchangePanel.Visibility = Visibility.Visible
        ' NaN means automatic height, so the measurement reports the content's natural height
        ' before the animation starts from 0.
        ExchangePanel.Height = Double.NaN

        Dim availableWidth = Math.Max(1.0, KeyScroll.ActualWidth - 18.0)
        ExchangePanel.Measure(New Size(availableWidth, Double.PositiveInfinity))
        Dim targetHeight = Math.Max(1.0,
                                    ExchangePanel.DesiredSize.Height - ExchangePanel.Margin.Top - ExchangePanel.Margin.Bottom)
        ExchangePanel.Height = 0.0

        Dim growth = New DoubleAnimation With {
            .From = 0.0,
            .To = targetHeight,
            .Duration = New Duration(TimeSpan.FromMilliseconds(180)),
            .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut}
        }
        ' After growing, Height returns to automatic so the panel can resize with its content
        ' later. Focus goes to the first input of the open mode unless an operation is running.
        AddHandler growth.Completed, Sub()
                                        If showVersion = _exchangeAnimationVersion AndAlso IsLoaded Then
                                            ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, Nothing)
                                            ExchangePanel.Height = Double.NaN
                                            ExchangePanel.BringIntoView()
                                            If Not _busy Then
                                                If _exchangeMode = ExchangeMode.ExportKey Then
                                                    TransportPassword.Focus()
                                                ElseIf _exchangeMode = ExchangeMode.ImportKey Then
                                                    btnBrowseImport.Focus()
                                                End If
                                            End If
                                        End If
                                    End Sub
        ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, growth)
    End Sub

    ''' <summary>
    ''' ActualHeight is read before the animation is removed, so a hide during a grow starts from
    ''' the height reached so far. A non-animated call, a panel that is not visible or a zero height
    ''' collapses immediately.
    ''' </summary>
    Private Sub HideExchangePanel(animate As Boolean)
        _exchangeAnimationVersion += 1
        Dim hideVersion = _exchangeAnimationVersion
        Dim currentHeight = ExchangePanel.ActualHeight
        ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, Nothing)
        If Not animate OrElse ExchangePanel.Visibility <> Visibility.Visible OrElse currentHeight <= 0 Then
            ExchangePanel.Visibility = Visibility.Collapsed
            ExchangePanel.Height = Double.NaN
            Return
        End If

        ' The local Height is pinned to the current value so the panel does not jump before the
        ' shrink animation takes over.
        ExchangePanel.Height = currentHeight
        Dim shrink = New DoubleAnimation With {
            .From = currentHeight,
            .To = 0.0,
            .Duration = New Duration(TimeSpan.FromMilliseconds(160)),
            .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseIn}
        }
        AddHandler shrink.Completed, Sub()
                                        If hideVersion = _exchangeAnimationVersion Then
                                            ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, Nothing)
                                            ExchangePanel.Visibility = Visibility.Collapsed
                                            ExchangePanel.Height = Double.NaN
                                        End If
                                    End Sub
        ExchangePanel.BeginAnimation(FrameworkElement.HeightProperty, shrink)
    End Sub

    ''' <summary>
    ''' Resets all exchange state: mode, bound key, import path, both transport fields, error text
    ''' and rows. By default there is no animation, because most callers close the form as a side
    ''' effect; only the Cancel button animates it.
    ''' </summary>
    Private Sub CloseExchange(Optional animate As Boolean = False)
        HideExchangePanel(animate)
        _exchangeMode = ExchangeMode.None
        _exchangeKeyId = Nothing
        _importFilePath = Nothing
        SetTransportPasswordVisibility(False)
        SetTransportConfirmVisibility(False)
        TransportPassword.Clear()
        TransportConfirm.Clear()
        SetExchangeError(Nothing)
        ImportFileName.Text = "Keine Datei ausgewählt."
        ImportFileName.ToolTip = Nothing
        ImportFileRow.Visibility = Visibility.Collapsed
        TransportRepeatRow.Visibility = Visibility.Collapsed
        RenameSection.Visibility = Visibility.Visible
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Focus goes to the rename box if it is enabled, otherwise to the key list.
    ''' </summary>
    Private Sub ExchangeCancelClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        CloseExchange(True)
        Status.Text = "Austausch abgebrochen."
        If RenameName.IsEnabled Then
            RenameName.Focus()
        Else
            Keys.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Works only in import mode. The session stamp, the generation and IsLoaded are all checked
    ''' again after the modal dialog before the chosen path is stored.
    ''' </summary>
    Private Sub BrowseImportClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy OrElse _exchangeMode <> ExchangeMode.ImportKey Then Return
        Try
            RequireReady(AvailabilityReason())
            Dim stamp As New QuickCryptSessionStamp()
            Dim generation = _generation
            Dim dialog As New OpenFileDialog With {
                .Filter = "Heimdall QuickKey (*.hqk)|*.hqk",
                .CheckFileExists = True,
                .Multiselect = False
            }
            ' Der Dialog blockiert den UI-Thread; der Stamp verhindert das Einsetzen abgebrochener Zustaende. $heimdallWarnung
            If Not dialog.ShowDialog(Window.GetWindow(Me)) OrElse
               Not stamp.IsCurrent() OrElse generation <> _generation OrElse Not IsLoaded Then Return
            Dim info = New FileInfo(dialog.FileName)
            ' Files over 16384 bytes are refused here. The FormatException ends in the catch and
            ' is shown as an exchange error, and the previous selection stays.
            If info.Length > 16384 Then Throw New FormatException("Die QuickKey-Datei ist zu groß.")
            _importFilePath = dialog.FileName
            ImportFileName.Text = Path.GetFileName(_importFilePath)
            ImportFileName.ToolTip = _importFilePath
            ' A new file invalidates any transport password typed for a previous file, so the
            ' field is emptied and focused.
            SetTransportPasswordVisibility(False)
            TransportPassword.Clear()
            SetExchangeError(Nothing)
            UpdateUiState()
            TransportPassword.Focus()
        Catch ex As Exception
            SetExchangeError(QuickCryptCryptoService.FriendlyError(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Nothing or an empty string hides the error line; any other text shows it.
    ''' </summary>
    Private Sub SetExchangeError(message As String)
        ExchangeError.Text = If(message, String.Empty)
        ExchangeError.Visibility = If(String.IsNullOrEmpty(message), Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub ApplyToolTips()
        SetToolTip(Keys, "Gespeicherte QuickKeys", "Wähle einen Key für seine Verwaltungsaktionen. Der Name für einen neuen Key wird durch die Auswahl nicht verändert.")
        SetToolTip(KeyName, "Name des neuen QuickKeys", "Gib einen verständlichen Namen mit bis zu 80 Zeichen ein. Dieser Bereich erstellt einen neuen Key.")
        SetToolTip(KeyPassword, "QuickKey-Passwort", "Du bestimmst die Passwortlänge. Lange, schwer erratbare Passwörter bieten mehr Schutz. Dein Passwort öffnet die Texte dieses Keys auch ohne Profil und wird nicht als Passwort gespeichert.")
        SetToolTip(btnToggleKeyPassword, "QuickKey-Passwort anzeigen oder verbergen", "Schaltet die Darstellung des neuen QuickKey-Passworts um.")
        SetToolTip(btnGenerateKeyPassword, "QuickKey-Passwort generieren", "Öffnet den Heimdall-Passwortgenerator. 'Automatisch einfügen' übernimmt das Passwort in beide neuen QuickKey-Passwortfelder.")
        SetToolTip(KeyPasswordConfirm, "QuickKey-Passwort wiederholen", "Gib dasselbe Passwort erneut ein. Sobald Name und beide Passwörter passen, ist Erstellen bereit.")
        SetToolTip(btnToggleKeyPasswordConfirm, "Wiederholung anzeigen oder verbergen", "Zeigt oder verbirgt die Wiederholung des QuickKey-Passworts.")
        SetToolTip(btnCreate, "QuickKey erstellen", "Erstellt einen unabhängigen Key aus deinem eigenen Passwort und speichert ihn für den Schnellzugriff geschützt im Profil.")
        SetToolTip(RenameName, "Name des ausgewählten QuickKeys", "Hier änderst du ausschließlich den Namen. Schlüssel, Kennung und QuickKey-Passwort bleiben erhalten.")
        SetToolTip(btnRename, "QuickKey umbenennen", "Wähle einen gespeicherten Key und gib einen neuen Namen ein. Ein Passwort ist dafür nicht erforderlich.")
        SetToolTip(btnDelete, "QuickKey löschen", "Entfernt den ausgewählten Key nach Bestätigung aus dem Profil. Seine Texte lassen sich weiterhin mit dem ursprünglichen QuickKey-Passwort oder einer weiteren Schlüsselkopie öffnen.")
        SetToolTip(btnExport, "QuickKey exportieren", "Wähle zuerst einen Key. Dieser Button fährt direkt unter Importieren und Exportieren den Passwortbereich auf.")
        SetToolTip(btnImport, "QuickKey importieren", "Fährt die Dateiauswahl und das Transportpasswort direkt unter den Austauschbuttons auf. Ein gespeicherter Key muss dafür nicht ausgewählt sein.")
        SetToolTip(btnBrowseImport, "QuickKey-Datei auswählen", "Wähle die erhaltene .hqk-Datei. Zum Öffnen benötigst du ihr Transportpasswort.")
        SetToolTip(TransportPassword, "Transportpasswort", "Schützt ausschließlich die .hqk-Datei. Es ersetzt nicht das ursprüngliche QuickKey-Passwort für Nachrichten. Die Passwortlänge wählst du selbst.")
        SetToolTip(btnToggleTransportPassword, "Transportpasswort anzeigen oder verbergen", "Im Import und Export kannst du das Transportpasswort vorübergehend anzeigen.")
        SetToolTip(btnGenerateTransportPassword, "Transportpasswort generieren", "Nur beim Export: Öffnet den Passwortgenerator und übernimmt das Passwort auf Wunsch in beide Exportfelder.")
        SetToolTip(TransportConfirm, "Transportpasswort wiederholen", "Für den Export müssen beide Eingaben genau übereinstimmen. Ein Import benötigt nur das erhaltene Transportpasswort.")
        SetToolTip(btnToggleTransportConfirm, "Wiederholung anzeigen oder verbergen", "Zeigt oder verbirgt die Wiederholung des Export-Transportpassworts.")
        SetToolTip(btnExchangeConfirm, "Austausch ausführen", "Führt den angezeigten Import oder Export aus, sobald seine Eingaben vollständig sind. BEREIT bestätigt die Eingaben; das Importpasswort wird erst bei der Entschlüsselung geprüft.")
        SetToolTip(btnExchangeCancel, "Austausch abbrechen", "Klappt den Austauschbereich zu und leert seine Passwortfelder. Die Eingaben für einen neuen Key bleiben erhalten.")
    End Sub

    ''' <summary>
    ''' ShowOnDisabled keeps the explanations reachable on disabled buttons, where they tell the
    ''' user what is still missing.
    ''' </summary>
    Private Sub SetToolTip(element As FrameworkElement, title As String, text As String)
        Dim panel = New StackPanel()
        panel.Children.Add(New TextBlock With {.Text = title, .Style = TryCast(FindResource("TooltipTitle"), Style)})
        panel.Children.Add(New TextBlock With {
            .Text = text,
            .Style = TryCast(FindResource("TooltipText"), Style),
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 400
        })
        element.ToolTip = New ToolTip With {.Content = panel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Falls back to the executing assembly when there is no entry assembly, and shows just the
    ''' product name when no version is available.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        Dim ver = asm.GetName().Version
        txtFooterVersion.Text = If(ver Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(ver))
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        Dim result = $"{version.Major}.{version.Minor}"
        If version.Build > 0 OrElse version.Revision > 0 Then result &= "." & Math.Max(0, version.Build).ToString()
        If version.Revision > 0 Then result &= "." & version.Revision.ToString()
        Return result
    End Function

    ''' <summary>
    ''' The password is captured, both fields are masked and cleared, and the view is marked busy
    ''' before awaiting key creation, so the fields are empty while the key is derived. The slot
    ''' limit is checked again on a fresh snapshot.
    ''' </summary>
    Private Async Sub CreateClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Dim generation = _generation
        Dim keyInfo As QuickCryptKeyPayload = Nothing
        Dim password As String = Nothing
        Try
            RequireReady(CreateReason())
            Dim stamp As New QuickCryptSessionStamp()
            Dim newKeyName = KeyName.Text
            password = KeyPassword.Password
            SetKeyPasswordVisibility(False)
            SetKeyPasswordConfirmVisibility(False)
            SetBusy(True, "create")
            KeyPassword.Clear()
            KeyPasswordConfirm.Clear()
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                If snapshot.Data.Keys.Count >= 8 Then _
                    Throw New InvalidOperationException("Alle acht QuickKey-Plätze sind belegt.")
                Status.Text = "QuickKey wird aus dem Passwort erstellt …"
                ' CreatePasswordKeyAsync receives the trimmed-or-not name exactly as typed and the
                ' snapshot's Settings; the awaited result is what AddKey stores.
                keyInfo = Await QuickCryptCryptoService.CreatePasswordKeyAsync(newKeyName, password, snapshot.Data.Settings)
            End Using
            password = Nothing
            ' After the await, a changed session or generation, or an unloaded view, returns
            ' without storing the key; Finally still wipes the key bytes and resets the fields.
            If Not stamp.IsCurrent() OrElse generation <> _generation OrElse Not IsLoaded Then Return
            QuickCryptProfileService.AddKey(keyInfo.DisplayName, keyInfo)
            KeyName.Clear()
            RefreshKeys(keyInfo.KeyId)
            Status.Text = "QuickKey erstellt. Dein QuickKey-Passwort öffnet seine Texte auch ohne Profil."
        Catch ex As Exception
            ' Errors are shown only if the view is unchanged and loaded, so a failure after a
            ' session end does not overwrite the logged-out message.
            If generation = _generation AndAlso IsLoaded Then Status.Text = QuickCryptCryptoService.FriendlyError(ex)
        Finally
            password = Nothing
            ' Runs on every path, including after AddKey, so the key bytes of the returned payload
            ' are zeroed.
            If keyInfo IsNot Nothing AndAlso keyInfo.KeyBytes IsNot Nothing Then CryptographicOperations.ZeroMemory(keyInfo.KeyBytes)
            SetKeyPasswordVisibility(False)
            SetKeyPasswordConfirmVisibility(False)
            KeyPassword.Clear()
            KeyPasswordConfirm.Clear()
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches to the open mode. The catch here handles RequireReady failures, while ExportAsync
    ''' and ImportAsync catch their own errors.
    ''' </summary>
    Private Async Sub ExchangeConfirmClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _busy Then Return
        Try
            RequireReady(ExchangeReason())
            If _exchangeMode = ExchangeMode.ExportKey Then
                Await ExportAsync()
            ElseIf _exchangeMode = ExchangeMode.ImportKey Then
                Await ImportAsync()
            End If
        Catch ex As Exception
            SetExchangeError(QuickCryptCryptoService.FriendlyError(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Captures the bound key id and the transport secret, then masks and clears both fields and
    ''' marks the view busy before the save dialog. The key is read again from a fresh snapshot by
    ''' id. If the dialog is cancelled, the form stays open but Finally has emptied its password
    ''' fields.
    ''' </summary>
    Private Async Function ExportAsync() As Task
        Dim generation = _generation
        Dim exportedText As String = Nothing
        Dim transportSecret As String = Nothing
        Try
            Dim stamp As New QuickCryptSessionStamp()
            Dim exportKeyId = _exchangeKeyId
            transportSecret = TransportPassword.Password
            SetExchangeError(Nothing)
            SetTransportPasswordVisibility(False)
            SetTransportConfirmVisibility(False)
            SetBusy(True, "export")
            TransportPassword.Clear()
            TransportConfirm.Clear()
            Dim dialog As New SaveFileDialog With {
                .Filter = "Heimdall QuickKey (*.hqk)|*.hqk",
                .FileName = "QuickKey.hqk",
                .DefaultExt = ".hqk",
                .AddExtension = True
            }
            ' Der Save-Dialog blockiert; der Stamp verhindert das Einsetzen abgebrochener Zustaende. $heimdallWarnung
            If Not dialog.ShowDialog(Window.GetWindow(Me)) OrElse
               Not stamp.IsCurrent() OrElse generation <> _generation OrElse Not IsLoaded Then Return
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                ' Single throws if the key was deleted or appears twice, and that exception lands
                ' in the catch as an export error.
                Dim keyInfo = snapshot.Data.Keys.Single(Function(entry) entry.KeyId = exportKeyId)
                QuickCryptCryptoService.ValidatePasswordKey(keyInfo)
                Status.Text = "QuickKey wird verschlüsselt …"
                ' The whole payload is serialized to JSON and encrypted with the transport secret
                ' and the literal prefix "HQK1:", the same prefix ImportAsync passes to
                ' DecryptAsync.
                exportedText = Await QuickCryptCryptoService.EncryptAsync(
                    JsonSerializer.Serialize(keyInfo), Nothing, transportSecret, snapshot.Data.Settings, "HQK1:")
                transportSecret = Nothing
                ' Checked again after the await, so nothing is written to disk for a session or
                ' view that changed during encryption.
                If Not stamp.IsCurrent() OrElse generation <> _generation OrElse Not IsLoaded Then Return
                ' UTF8Encoding(False) writes the file without a byte order mark.
                File.WriteAllText(dialog.FileName, exportedText, New UTF8Encoding(False))
            End Using
            CloseExchange()
            Status.Text = "QuickKey exportiert. Transportpasswort getrennt von der Datei weitergeben."
        Catch ex As Exception
            If generation = _generation AndAlso IsLoaded Then
                SetExchangeError(QuickCryptCryptoService.FriendlyError(ex))
                Status.Text = "QuickKey konnte nicht exportiert werden."
            End If
        Finally
            transportSecret = Nothing
            SetTransportPasswordVisibility(False)
            SetTransportConfirmVisibility(False)
            TransportPassword.Clear()
            TransportConfirm.Clear()
            SetBusy(False)
        End Try
    End Function

    ''' <summary>
    ''' Rechecks the 16384-byte limit at import time, reads the file, checks for a free slot,
    ''' decrypts with the transport secret and deserializes the payload. The payload is then
    ''' validated before the stamp and generation checks that gate AddKey. On success the imported
    ''' key is selected and the form closes.
    ''' </summary>
    Private Async Function ImportAsync() As Task
        Dim generation = _generation
        Dim decryptedText As String = Nothing
        Dim imported As QuickCryptKeyPayload = Nothing
        Dim transportSecret As String = Nothing
        Try
            Dim stamp As New QuickCryptSessionStamp()
            Dim sourcePath = _importFilePath
            transportSecret = TransportPassword.Password
            SetExchangeError(Nothing)
            SetTransportPasswordVisibility(False)
            SetBusy(True, "import")
            TransportPassword.Clear()
            ' The size was checked at browse time, but the file is read now, so the limit is
            ' applied again to its current length.
            If New FileInfo(sourcePath).Length > 16384 Then Throw New FormatException("Die QuickKey-Datei ist zu groß.")
            Dim exchangeText = File.ReadAllText(sourcePath)
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                If snapshot.Data.Keys.Count >= 8 Then _
                    Throw New InvalidOperationException("Alle acht QuickKey-Plätze sind belegt.")
                Status.Text = "QuickKey wird entschlüsselt …"
                Dim parsedKeyId As Guid
                decryptedText = Await QuickCryptCryptoService.DecryptAsync(
                    exchangeText, snapshot.Data, transportSecret, "HQK1:", Nothing)
                transportSecret = Nothing
                imported = JsonSerializer.Deserialize(Of QuickCryptKeyPayload)(decryptedText)
                decryptedText = Nothing
                ' KeyBytes must be exactly 32 bytes long; a missing payload or byte array is
                ' rejected the same way.
                If imported Is Nothing OrElse imported.KeyBytes Is Nothing OrElse imported.KeyBytes.Length <> 32 Then _
                    Throw New FormatException("Ungültige QuickKey-Datei.")
                ' Format "N" accepts only 32 hex digits without hyphens, so
                ' "0123456789abcdef0123456789abcdef" passes and the hyphenated form of the same
                ' value fails.
                If Not Guid.TryParseExact(imported.KeyId, "N", parsedKeyId) Then _
                    Throw New FormatException("Ungültige QuickKey-Kennung.")
                If Not stamp.IsCurrent() OrElse generation <> _generation OrElse Not IsLoaded Then Return
                QuickCryptProfileService.AddKey(imported.DisplayName, imported)
                RefreshKeys(imported.KeyId)
            End Using
            CloseExchange()
            Status.Text = "QuickKey importiert und ausgewählt."
        Catch ex As Exception
            If generation = _generation AndAlso IsLoaded Then
                SetExchangeError(QuickCryptCryptoService.FriendlyError(ex))
                Status.Text = "QuickKey konnte nicht importiert werden."
            End If
        Finally
            transportSecret = Nothing
            ' Zeroed on every path, including after AddKey has stored the key, so the deserialized
            ' bytes do not stay in memory.
            If imported IsNot Nothing AndAlso imported.KeyBytes IsNot Nothing Then
                CryptographicOperations.ZeroMemory(imported.KeyBytes)
            End If
            SetTransportPasswordVisibility(False)
            TransportPassword.Clear()
            SetBusy(False)
        End Try
    End Function

End Class
End Namespace
