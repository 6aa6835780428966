' Provides a WPF control that re-keys an archive file made of consecutive encrypted envelopes. It
' can list the envelopes, validate each one with the current key, or rewrite every envelope under
' a new password into a temporary file; that file replaces the original, or becomes a new copy,
' only when no entry failed. Button handlers on the UI thread collect the input, set the shared
' _isBusy flag, open an operation scope and hand the work to Task.Run workers. The workers send
' status text, log lines and errors back through IProgress, and ApplyProgress applies them on the
' UI thread. Key material travels in CurrentKeyContext and NewKeyContext objects and in per-run
' caches of derived old keys, and Finally blocks zero all of it when the work ends. Input handlers
' keep each password box in step with its plain-text mirror and recompute readiness, while a
' capped live log with an error-only view and a timer-animated collapsible content row complete
' the view.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Helpers

Partial Public Class ArchiveRewrapView
    Inherits UserControl

    ''' <summary>
    ''' Each of the three operation handlers sets this to True before its first await, and
    ''' SetBusy(False) clears it in their Finally blocks. Most input and button handlers return
    ''' early while it is set, so a second operation cannot start over a running one.
    ''' </summary>
    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Remembers which help button opened the help slider, so focus can return to it when the
    ''' slider closes.
    ''' </summary>
    Private _lastHelpButton As Button
    ''' <summary>
    ''' One flag per password field, True while the plain-text mirror TextBox is shown instead of
    ''' the PasswordBox. Each toggle button flips its flag and SetFieldVisibility applies it.
    ''' </summary>
    Private _showCurrentPassword As Boolean
    Private _showNewPassword As Boolean
    Private _showRepeatPassword As Boolean
    ''' <summary>
    ''' Re-entrancy guard for the two-way copy between each PasswordBox and its mirror TextBox.
    ''' Writing one raises the other's change event, and this flag makes that echoed event return
    ''' without copying the value back.
    ''' </summary>
    Private _syncingPasswordFields As Boolean
    ''' <summary>
    ''' Wraps the busy status text block and the progress bar. It is created in the constructor
    ''' after InitializeComponent, because those controls do not exist before that call.
    ''' </summary>
    Private _progressDisplay As ProgressDisplayHelper

    ''' <summary>
    ''' State of the collapse animation for the archive-content row: the logical collapsed state,
    ''' the running timer, its start time, and the start and target pixel heights of the content row
    ''' and the log row.
    ''' </summary>
    Private _isArchiveContentCollapsed As Boolean = False
    Private _archiveContentAnimationTimer As DispatcherTimer
    Private _archiveContentAnimationStart As DateTime
    Private _archiveContentStartHeight As Double
    Private _archiveContentTargetHeight As Double
    Private _logStartHeight As Double
    Private _logTargetHeight As Double
    ''' <summary>
    ''' Pixel height of the content row when collapsed. The animation targets also never give either
    ''' row less than this.
    ''' </summary>
    Private Const ArchiveContentCollapsedHeight As Double = 80
    ''' <summary>
    ''' Duration of the height animation. ArchiveContentAnimation_Tick divides the elapsed time by
    ''' this value to get a progress between 0 and 1.
    ''' </summary>
    Private Const ArchiveContentAnimationMilliseconds As Double = 220
    ''' <summary>
    ''' Upper bound for both the stored live log lines and the ListBox items. The oldest lines are
    ''' dropped first.
    ''' </summary>
    Private Const MaxLogLines As Integer = 500

    ''' <summary>
    ''' Shared by all help buttons. It stores the clicked button for later refocus and opens the
    ''' help slider with the relative path of a help content file.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        ArchiveRewrapHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub ArchiveContentHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ArchiveRewrap/ArchivinhaltUndPruefung.json")
    End Sub

    Private Sub CurrentKeyHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ArchiveRewrap/AktuellerSchluessel.json")
    End Sub

    Private Sub NewProtectionHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ArchiveRewrap/NeuerSchutz.json")
    End Sub

    Private Sub ProtectionModeHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ArchiveRewrap/Schutzmodus.json")
    End Sub

    Private Sub ArchiveOutputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "ArchiveRewrap/ArchivUndAusgabe.json")
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the help button that opened the slider. Nothing happens when the
    ''' slider was opened by a sender that is not a Button.
    ''' </summary>
    Private Sub ArchiveRewrapHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Ignored while an operation runs, because SetBusy disables the new-password inputs during
    ''' that time.
    ''' </summary>
    Private Sub GenerateNewPassword_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Exit Sub

        ArchiveRewrapPasswordGeneratorSlider.ShowGenerator()
    End Sub

    ''' <summary>
    ''' Writes the generated password into both the new password box and the repeat box, so the
    ''' match check passes. Their PasswordChanged handlers also mirror the value into the visible
    ''' text boxes if those are shown, and readiness is recomputed afterwards.
    ''' </summary>
    Private Sub PasswordGenerator_PasswordSelected(sender As Object, e As PasswordSelectedEventArgs)
        If _isBusy Then Exit Sub

        txtNewPassword.Password = e.Password
        txtNewPasswordRepeat.Password = e.Password
        UpdateArchiveRewrapStartZoneState()
    End Sub

    ''' <summary>
    ''' Focuses whichever of the two new-password controls is currently visible, according to the
    ''' show/hide flag.
    ''' </summary>
    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        If _showNewPassword Then
            txtNewPasswordVisible.Focus()
        Else
            txtNewPassword.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Each toggle flips its flag, swaps the PasswordBox and its mirror TextBox, and moves focus
    ''' into the control now shown.
    ''' </summary>
    Private Sub ToggleCurrentPassword_Click(sender As Object, e As RoutedEventArgs)
        _showCurrentPassword = Not _showCurrentPassword
        SetFieldVisibility(txtPassword, txtCurrentPasswordVisible, btnToggleCurrentPassword, _showCurrentPassword, True)
    End Sub

    Private Sub ToggleNewPassword_Click(sender As Object, e As RoutedEventArgs)
        _showNewPassword = Not _showNewPassword
        SetFieldVisibility(txtNewPassword, txtNewPasswordVisible, btnToggleNewPassword, _showNewPassword, True)
    End Sub

    Private Sub ToggleRepeatPassword_Click(sender As Object, e As RoutedEventArgs)
        _showRepeatPassword = Not _showRepeatPassword
        SetFieldVisibility(txtNewPasswordRepeat, txtNewPasswordRepeatVisible, btnToggleNewPasswordRepeat, _showRepeatPassword, True)
    End Sub

    ''' <summary>
    ''' Switches one password field between masked and plain-text display. Showing copies the
    ''' password into the TextBox and puts the caret at the end. Hiding clears the TextBox so the
    ''' plain text does not remain in it. The guard flag stays set during the switch, so the
    ''' TextChanged raised by the copy does not write back into the PasswordBox. Returns silently if
    ''' any of the three controls is missing.
    ''' </summary>
    Private Sub SetFieldVisibility(passwordBox As PasswordBox, textBox As TextBox, toggleButton As Button, showPlainText As Boolean, Optional focusField As Boolean = False)
        If passwordBox Is Nothing OrElse textBox Is Nothing OrElse toggleButton Is Nothing Then Exit Sub

        ' Set before Text is touched and reset in Finally, so an exception cannot leave
        ' synchronisation switched off.
        _syncingPasswordFields = True
        Try
            If showPlainText Then
                textBox.Text = passwordBox.Password
                passwordBox.Visibility = Visibility.Collapsed
                textBox.Visibility = Visibility.Visible
                toggleButton.Content = "Verbergen"
                If focusField Then
                    textBox.CaretIndex = textBox.Text.Length
                    textBox.Focus()
                End If
            Else
                textBox.Visibility = Visibility.Collapsed
                passwordBox.Visibility = Visibility.Visible
                textBox.Clear()
                toggleButton.Content = "Anzeigen"
                If focusField Then passwordBox.Focus()
            End If
        Finally
            _syncingPasswordFields = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies the PasswordBox content into the mirror TextBox after the password changes, but only
    ''' while plain text is shown. It is skipped when the change itself came from the mirror,
    ''' because the flag is then set.
    ''' </summary>
    Private Sub SynchronizeVisibleField(passwordBox As PasswordBox, textBox As TextBox, showPlainText As Boolean)
        If _syncingPasswordFields Then Exit Sub
        If Not showPlainText Then Exit Sub
        If passwordBox Is Nothing OrElse textBox Is Nothing Then Exit Sub

        _syncingPasswordFields = True
        Try
            textBox.Text = passwordBox.Password
        Finally
            _syncingPasswordFields = False
        End Try
    End Sub

    ''' <summary>
    ''' Reverse direction: typing in a visible mirror updates the matching PasswordBox. The sender
    ''' is matched by identity to its PasswordBox, and an unknown sender changes nothing.
    ''' </summary>
    Private Sub VisiblePassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _syncingPasswordFields Then Exit Sub

        Dim targetPasswordBox As PasswordBox = Nothing
        If sender Is txtCurrentPasswordVisible Then
            targetPasswordBox = txtPassword
        ElseIf sender Is txtNewPasswordVisible Then
            targetPasswordBox = txtNewPassword
        ElseIf sender Is txtNewPasswordRepeatVisible Then
            targetPasswordBox = txtNewPasswordRepeat
        End If

        If targetPasswordBox IsNot Nothing Then
            ' Guarded so that the PasswordChanged event raised by this assignment does not copy
            ' the value straight back into the TextBox.
            _syncingPasswordFields = True
            Try
                targetPasswordBox.Password = DirectCast(sender, TextBox).Text
            Finally
                _syncingPasswordFields = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the view and brings every dependent control state in line with the initial radio
    ''' selections before first display. Each Update call reads the controls, so all of them must
    ''' run after InitializeComponent.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _progressDisplay = New ProgressDisplayHelper(txtBusyStatus, progressWork)

        ' Profil-Standardpasswort ist Default für Archive mit Schlüsselwechsel
        CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginPassword, rbUseManualPassword)

        ' Password mode and output mode are applied first, then readiness, because the readiness
        ' check reads the selections those two calls set up.
        UpdatePasswordModeState()
        UpdateOutputModeState()
        UpdateArchiveContentToggleButton()
        UpdateArchiveRewrapStartZoneState()
        UpdateLogFilterButtons()
        ApplyStaticToolTips()
        UpdateFooterVersion()
    End Sub

    Private Sub ShowProgressPanel()
        If bdProgressPanel IsNot Nothing Then
            bdProgressPanel.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub HideProgressPanel()
        If bdProgressPanel IsNot Nothing Then
            bdProgressPanel.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Stops a running collapse animation so its timer does not keep ticking against rows of a
    ''' control that has left the visual tree.
    ''' </summary>
    Private Sub ArchiveRewrapView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        StopArchiveContentAnimation()
    End Sub

    ''' <summary>
    ''' Switching between profile key and manual password changes which inputs are required, so
    ''' readiness is recomputed after the field states.
    ''' </summary>
    Private Sub KeySource_Checked(sender As Object, e As RoutedEventArgs)
        UpdatePasswordModeState()
        UpdateArchiveRewrapStartZoneState()
    End Sub

    ''' <summary>
    ''' The null checks turn the call into a no-op when it arrives before the controls it reads
    ''' exist.
    ''' </summary>
    Private Sub PasswordInputChanged(sender As Object, e As RoutedEventArgs)
        If rbUseManualPassword Is Nothing OrElse txtPassword Is Nothing Then Exit Sub
        SynchronizeVisibleField(txtPassword, txtCurrentPasswordVisible, _showCurrentPassword)
        UpdateArchiveRewrapStartZoneState()
    End Sub

    ''' <summary>
    ''' Both new-password boxes share this handler; the sender's identity picks which mirror to
    ''' refresh.
    ''' </summary>
    Private Sub StartPasswordInputChanged(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Exit Sub
        If sender Is txtNewPassword Then
            SynchronizeVisibleField(txtNewPassword, txtNewPasswordVisible, _showNewPassword)
        ElseIf sender Is txtNewPasswordRepeat Then
            SynchronizeVisibleField(txtNewPasswordRepeat, txtNewPasswordRepeatVisible, _showRepeatPassword)
        End If
        UpdateArchiveRewrapStartZoneState()
    End Sub

    Private Sub StartInputChanged(sender As Object, e As TextChangedEventArgs)
        If _isBusy Then Exit Sub
        UpdateArchiveRewrapStartZoneState()
    End Sub

    Private Sub OutputMode_Checked(sender As Object, e As RoutedEventArgs)
        UpdateOutputModeState()
        UpdateArchiveRewrapStartZoneState()
    End Sub

    ''' <summary>
    ''' Sets which current-password inputs are enabled. In profile mode the typed password is
    ''' cleared, so a stale manual password is never used. While busy, all three inputs are forced
    ''' off. The mirror text box and its toggle button follow the PasswordBox's enabled state, and
    ''' plain-text display is switched off when the field ends up disabled or unused.
    ''' </summary>
    Private Sub UpdatePasswordModeState()
        CredentialUiHelper.UpdatePasswordState(rbUseLoginPassword, rbUseManualPassword, txtPassword, txtPasswordLabel)
        Dim useLoginPassword = rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked.GetValueOrDefault(False)
        If useLoginPassword AndAlso txtPassword IsNot Nothing Then txtPassword.Clear()
        If _isBusy Then
            If rbUseManualPassword IsNot Nothing Then rbUseManualPassword.IsEnabled = False
            If rbUseLoginPassword IsNot Nothing Then rbUseLoginPassword.IsEnabled = False
            If txtPassword IsNot Nothing Then txtPassword.IsEnabled = False
        End If
        If txtPassword IsNot Nothing Then
            If txtCurrentPasswordVisible IsNot Nothing Then txtCurrentPasswordVisible.IsEnabled = txtPassword.IsEnabled
            If btnToggleCurrentPassword IsNot Nothing Then btnToggleCurrentPassword.IsEnabled = txtPassword.IsEnabled
            If Not txtPassword.IsEnabled OrElse useLoginPassword Then
                If _showCurrentPassword Then
                    _showCurrentPassword = False
                    ' Called without moving focus, so a mode change does not pull focus into a
                    ' hidden field.
                    SetFieldVisibility(txtPassword, txtCurrentPasswordVisible, btnToggleCurrentPassword, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The output folder label, picker and text box are shown and usable only in new-copy mode, and
    ''' never while an operation runs.
    ''' </summary>
    Private Sub UpdateOutputModeState()
        Dim writeToFolder As Boolean = rbWriteToOutputFolder IsNot Nothing AndAlso rbWriteToOutputFolder.IsChecked.GetValueOrDefault(False)
        If txtOutputFolderLabel IsNot Nothing Then
            txtOutputFolderLabel.Visibility = If(writeToFolder, Visibility.Visible, Visibility.Collapsed)
        End If
        If gridOutputFolder IsNot Nothing Then
            gridOutputFolder.Visibility = If(writeToFolder, Visibility.Visible, Visibility.Collapsed)
        End If
        If txtOutputFolder IsNot Nothing Then txtOutputFolder.IsEnabled = writeToFolder AndAlso Not _isBusy
        If btnBrowseOutput IsNot Nothing Then btnBrowseOutput.IsEnabled = writeToFolder AndAlso Not _isBusy
    End Sub

    ''' <summary>
    ''' Recomputes readiness from the current inputs and applies it to the start zone style, the
    ''' status text, the badge and the three action buttons. Scan and validate only need the archive
    ''' and the current key; rewrap needs every check in GetArchiveRewrapStartMissingReason. While
    ''' busy, the busy and progress texts are left alone, so readiness messages do not overwrite
    ''' running progress text.
    ''' </summary>
    Private Sub UpdateArchiveRewrapStartZoneState()
        If bdStartZone Is Nothing Then Exit Sub

        Dim missingReason = GetArchiveRewrapStartMissingReason()
        Dim isReady = String.IsNullOrWhiteSpace(missingReason)
        Dim canPrepare = CanScanOrValidateArchive()

        ' The styles are looked up by key with FindResource, which throws when a key is missing.
        ' The tooltip code uses TryFindResource instead, which does not throw.
        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        If txtStartZoneStatus IsNot Nothing Then txtStartZoneStatus.Text = If(isReady, "Bereit für den Archiv-Schlüsselwechsel", missingReason)
        If txtStartZoneBadge IsNot Nothing Then
            txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
            txtStartZoneBadge.Foreground = TryCast(FindResource(If(isReady, "BrushTextPrimary", "BrushTextSecondary")), Brush)
        End If
        If txtBusyStatus IsNot Nothing AndAlso Not _isBusy Then
            txtBusyStatus.Text = If(isReady, "Bereit", missingReason)
        End If
        If txtProgressDetail IsNot Nothing AndAlso Not _isBusy Then
            txtProgressDetail.Text = If(isReady, "Bereit für den Archiv-Schlüsselwechsel.", missingReason)
        End If
        If btnScan IsNot Nothing Then btnScan.IsEnabled = canPrepare AndAlso Not _isBusy
        If btnValidateArchive IsNot Nothing Then btnValidateArchive.IsEnabled = canPrepare AndAlso Not _isBusy
        If btnRewrapArchive IsNot Nothing Then btnRewrapArchive.IsEnabled = isReady AndAlso Not _isBusy
    End Sub

    ''' <summary>
    ''' Both predicates treat an empty reason as ready, so the reason functions are the single
    ''' source of the readiness rules.
    ''' </summary>
    Private Function CanStartArchiveRewrap() As Boolean
        Return String.IsNullOrWhiteSpace(GetArchiveRewrapStartMissingReason())
    End Function

    Private Function CanScanOrValidateArchive() As Boolean
        Return String.IsNullOrWhiteSpace(GetArchiveScanMissingReason())
    End Function

    ''' <summary>
    ''' Returns the first unmet requirement as a user message, or an empty string when the rewrap
    ''' may start. Scan prerequisites come first, then the new password, the repeat, their equality
    ''' and the output folder, so the message always names the earliest missing step. The comparison
    ''' is ordinal, so "Secret" and "secret" count as different.
    ''' </summary>
    Private Function GetArchiveRewrapStartMissingReason() As String
        Dim scanMissingReason = GetArchiveScanMissingReason()
        If Not String.IsNullOrWhiteSpace(scanMissingReason) Then Return scanMissingReason

        Dim newPassword = If(txtNewPassword Is Nothing, String.Empty, txtNewPassword.Password)
        Dim repeatPassword = If(txtNewPasswordRepeat Is Nothing, String.Empty, txtNewPasswordRepeat.Password)
        If String.IsNullOrWhiteSpace(newPassword) Then Return "Bitte ein neues Passwort eingeben."
        If String.IsNullOrWhiteSpace(repeatPassword) Then Return "Bitte das neue Passwort wiederholen."
        If Not String.Equals(newPassword, repeatPassword, StringComparison.Ordinal) Then Return "Neues Passwort und Wiederholung stimmen nicht überein."

        ' Here the folder is only checked for being non-blank. RequireOutputFolder tests whether
        ' it can be written when the rewrap actually starts.
        Dim writeToFolder = rbWriteToOutputFolder IsNot Nothing AndAlso rbWriteToOutputFolder.IsChecked.GetValueOrDefault(False)
        If writeToFolder AndAlso String.IsNullOrWhiteSpace(If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())) Then
            Return "Bitte einen Ausgabeordner wählen."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks what scanning and validation need: a path to an existing file and a usable current
    ''' key source. In profile mode it fetches a copy of the session key only to check that it is 32
    ''' bytes long. The copy is zeroed in Finally, which also runs when a Return inside the Try
    ''' leaves early. Any exception from fetching the key becomes a message instead of reaching the
    ''' UI.
    ''' </summary>
    Private Function GetArchiveScanMissingReason() As String
        If txtFile Is Nothing OrElse String.IsNullOrWhiteSpace(txtFile.Text) Then Return "Bitte zuerst ein HCA-Archiv auswählen."
        ' Only existence is checked here, not the extension. RequireArchivePath enforces ".hca"
        ' later and throws if the extension is wrong.
        If Not File.Exists(txtFile.Text.Trim()) Then Return "Das gewählte Archiv wurde nicht gefunden."

        Dim useLoginPassword = rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked.GetValueOrDefault(False)
        If useLoginPassword Then
            If Not SessionManager.IsLoggedIn Then Return "Bitte zuerst ein Profil anmelden."
            Dim loginKey As Byte() = Nothing
            Try
                loginKey = SessionManager.GetCurrentKeyCopy()
                If loginKey Is Nothing OrElse loginKey.Length <> 32 Then Return "Das Profil stellt keinen verwendbaren Schlüssel bereit."
            Catch
                Return "Der Profil-Schlüssel ist nicht verfügbar."
            Finally
                HeimdallCrypto.SecureZero(loginKey)
            End Try
        ElseIf String.IsNullOrWhiteSpace(If(txtPassword Is Nothing, String.Empty, txtPassword.Password)) Then
            Return "Bitte das aktuelle Passwort eingeben."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs the analysis: it reads every envelope header and, when a current key is available, also
    ''' validates each envelope. The key is optional here (BuildCurrentKeyContext(False)), so
    ''' without one the scan still lists the headers. The work runs on a thread-pool task, and
    ''' progress callbacks come back on the UI thread because the Progress object is created here.
    ''' The nested Finally blocks zero the key context, then clear the busy state, then end the
    ''' operation scope, and each step runs even if the one before it throws.
    ''' </summary>
    Private Async Sub BtnScan_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Exit Sub
        ' A click can still arrive after readiness changed but before the button state was
        ' updated. Refreshing the state then shows the current reason instead of starting.
        If Not CanScanOrValidateArchive() Then
            UpdateArchiveRewrapStartZoneState()
            Exit Sub
        End If

        BeginOperationLog()
        ClearGrid()

        Dim operationScope As IDisposable = Nothing
        Dim keyContext As CurrentKeyContext = Nothing

        Try
            ' Set just before the first statement that can throw, so the SetBusy(False) in Finally
            ' always pairs with it. SetBusy(True) further down also disables the controls.
            _isBusy = True
            operationScope = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.ArchiveScan)
            Dim archivePath As String = RequireArchivePath()
            keyContext = BuildCurrentKeyContext(False)
            Dim progress As New Progress(Of WorkProgressInfo)(Sub(info) ApplyProgress(info))

            ShowProgressPanel()
            SetBusy(True)
            SetStatus("Archivanalyse wird vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim result As ScanResult = Await Task.Run(Function() ScanArchiveEntries(archivePath, keyContext, True, progress))

            ShowEntriesInGrid(result.Entries)
            Log("")
            Log($"Archivanalyse abgeschlossen. Erkannte Einträge: {result.Entries.Count}")
            SetStatus($"Archivanalyse abgeschlossen. {result.Entries.Count} Einträge erkannt.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            ' Index 0 and total 0 make RenderErrorLog show this as a general error, not tied to
            ' any entry.
            RegisterOperationError(0, 0, If(txtFile Is Nothing, String.Empty, txtFile.Text), If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text), ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                SecureZeroKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationScope IsNot Nothing Then operationScope.Dispose()
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Same structure as the scan, but the current key is required: BuildCurrentKeyContext(True)
    ''' throws without one. ValidateArchiveWorker then checks every entry completely.
    ''' </summary>
    Private Async Sub BtnValidateArchive_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Exit Sub
        If Not CanScanOrValidateArchive() Then
            UpdateArchiveRewrapStartZoneState()
            Exit Sub
        End If

        BeginOperationLog()
        ClearGrid()

        Dim operationScope As IDisposable = Nothing
        Dim keyContext As CurrentKeyContext = Nothing

        Try
            _isBusy = True
            operationScope = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.ArchiveValidation)
            Dim archivePath As String = RequireArchivePath()
            keyContext = BuildCurrentKeyContext(True)
            Dim progress As New Progress(Of WorkProgressInfo)(Sub(info) ApplyProgress(info))

            ShowProgressPanel()
            SetBusy(True)
            SetStatus("Archivprüfung wird vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim result As WorkerResult = Await Task.Run(Function() ValidateArchiveWorker(archivePath, keyContext, progress))

            ShowEntriesInGrid(result.Entries)
            SetStatus("Archivprüfung abgeschlossen.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0, If(txtFile Is Nothing, String.Empty, txtFile.Text), If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text), ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                SecureZeroKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationScope IsNot Nothing Then operationScope.Dispose()
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Starts the key change. The Require* functions validate the input again and throw with a
    ''' message if something changed since the readiness check. The worker returns a result instead
    ''' of throwing for entry errors; an ErrorCount above zero means the archive was not replaced,
    ''' and the progress display is reset. Both key contexts are zeroed in Finally, and the new one
    ''' is zeroed even if zeroing the old one fails.
    ''' </summary>
    Private Async Sub BtnRewrapArchive_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Exit Sub
        If Not CanStartArchiveRewrap() Then
            UpdateArchiveRewrapStartZoneState()
            Exit Sub
        End If

        Dim oldKeyContext As CurrentKeyContext = Nothing
        Dim targetKeyContext As NewKeyContext = Nothing

        BeginOperationLog()
        ClearGrid()

        Dim operationScope As IDisposable = Nothing

        Try
            _isBusy = True
            operationScope = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.Rewrap)
            Dim archivePath As String = RequireArchivePath()
            oldKeyContext = BuildCurrentKeyContext(True)
            ' In fast mode this call already runs the key derivation for the new password, on the
            ' UI thread, before the worker starts.
            targetKeyContext = RequireNewKeyContext()
            Dim writeToOutputFolder As Boolean = rbWriteToOutputFolder IsNot Nothing AndAlso rbWriteToOutputFolder.IsChecked.GetValueOrDefault(False)
            Dim outputFolder As String = Nothing
            If writeToOutputFolder Then
                outputFolder = RequireOutputFolder()
            End If
            Dim progress As New Progress(Of WorkProgressInfo)(Sub(info) ApplyProgress(info))

            ShowProgressPanel()
            SetBusy(True)
            SetStatus("Archiv-Schlüsselwechsel wird vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim result As WorkerResult = Await Task.Run(Function() RewrapArchiveWorker(archivePath, oldKeyContext, targetKeyContext, writeToOutputFolder, outputFolder, progress))

            ShowEntriesInGrid(result.Entries)
            If result.ErrorCount = 0 Then
                SetStatus($"Archiv-Schlüsselwechsel abgeschlossen. {result.SuccessCount} Einträge erfolgreich verarbeitet.")
                SetProgressCompleted()
            Else
                SetStatus($"Archiv-Schlüsselwechsel abgebrochen. Erfolgreich: {result.SuccessCount}, Fehler: {result.ErrorCount}")
                SetProgressReset()
            End If
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0, If(txtFile Is Nothing, String.Empty, txtFile.Text), If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text), ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                Try
                    SecureZeroKeyContext(oldKeyContext)
                Finally
                    SecureZeroNewKeyContext(targetKeyContext)
                End Try
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationScope IsNot Nothing Then operationScope.Dispose()
                End Try
            End Try
        End Try
    End Sub

#Region "Browse"

    ''' <summary>
    ''' The dialog's filter lists the archive extension first. The chosen path is only shown here;
    ''' the text-changed readiness check validates it.
    ''' </summary>
    Private Sub BtnBrowse_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        Dim dialog As New OpenFileDialog()
        dialog.Filter = "Heimdall Archive (*.hca)|*.hca|Alle Dateien (*.*)|*.*"
        dialog.CheckFileExists = True
        dialog.Multiselect = False

        If dialog.ShowDialog() Then
            txtFile.Text = dialog.FileName
        End If
    End Sub

    Private Sub BtnBrowseOutput_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        Dim dialog As New OpenFolderDialog()
        If dialog.ShowDialog() Then
            txtOutputFolder.Text = dialog.FolderName
        End If
    End Sub

    ''' <summary>
    ''' Discards the stored log and the collected errors and returns to the all-lines view. It is
    ''' ignored while busy, so a running operation's log is not lost midway.
    ''' </summary>
    Private Sub BtnClear_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return
        _liveLogLines.Clear()
        _operationErrors.Clear()
        _showErrorsOnly = False
        If lstLog IsNot Nothing Then
            lstLog.Items.Clear()
        End If
        UpdateLogFilterButtons()
    End Sub

#End Region

    ''' <summary>
    ''' Backing store for the live log. It is kept apart from the ListBox so that leaving the error
    ''' view can rebuild the full list.
    ''' </summary>
    Private ReadOnly _liveLogLines As New List(Of String)()
    ''' <summary>
    ''' Errors collected for the current operation. The list is cleared when a new operation begins
    ''' or the log is cleared.
    ''' </summary>
    Private ReadOnly _operationErrors As New List(Of OperationErrorInfo)()
    ''' <summary>
    ''' While True, the ListBox shows the formatted error list; new live lines are still stored but
    ''' not added to the ListBox.
    ''' </summary>
    Private _showErrorsOnly As Boolean = False

    ''' <summary>
    ''' Resets the log, the errors and the filter at the start of each operation, so the error count
    ''' refers only to this run.
    ''' </summary>
    Private Sub BeginOperationLog()
        _liveLogLines.Clear()
        _operationErrors.Clear()
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Adds an error record, with null strings replaced by empty ones, and refreshes the error
    ''' count on the button. If the error view is open it is rebuilt, so the new error appears at
    ''' once.
    ''' </summary>
    Private Sub RegisterOperationError(currentIndex As Integer,
                                   totalCount As Integer,
                                   sourcePath As String,
                                   outputPath As String,
                                   message As String)
        _operationErrors.Add(New OperationErrorInfo With {
        .CurrentIndex = currentIndex,
        .TotalCount = totalCount,
        .SourcePath = If(sourcePath, String.Empty),
        .OutputPath = If(outputPath, String.Empty),
        .Message = If(message, String.Empty)
    })

        UpdateLogFilterButtons()

        If _showErrorsOnly Then
            RenderErrorLog()
        End If
    End Sub

    Private Sub BtnShowAllLog_Click(sender As Object, e As RoutedEventArgs)
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Does nothing when there are no errors, matching the disabled button, so the view never
    ''' switches to an empty error list.
    ''' </summary>
    Private Sub BtnShowErrorLog_Click(sender As Object, e As RoutedEventArgs)
        If _operationErrors.Count = 0 Then Exit Sub
        _showErrorsOnly = True
        UpdateLogFilterButtons()
        RenderErrorLog()
    End Sub

    ''' <summary>
    ''' Highlights the active filter. The error button shows the count, for example "Fehler (3)",
    ''' and is enabled only when there is at least one error. It is dimmed to 0.82 only while it has
    ''' errors but is not the active view.
    ''' </summary>
    Private Sub UpdateLogFilterButtons()
        If btnShowAllLog IsNot Nothing Then
            btnShowAllLog.FontWeight = If(_showErrorsOnly, FontWeights.Normal, FontWeights.SemiBold)
            btnShowAllLog.Opacity = If(_showErrorsOnly, 0.72, 1.0)
        End If
        If btnShowErrorLog IsNot Nothing Then
            btnShowErrorLog.Content = $"Fehler ({_operationErrors.Count})"
            btnShowErrorLog.IsEnabled = _operationErrors.Count > 0
            btnShowErrorLog.FontWeight = If(_showErrorsOnly, FontWeights.SemiBold, FontWeights.Normal)
            btnShowErrorLog.Opacity = If(_showErrorsOnly OrElse _operationErrors.Count = 0, 1.0, 0.82)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the ListBox from the stored lines. Used when a new operation begins and when
    ''' leaving the error view.
    ''' </summary>
    Private Sub RenderLiveLog()
        If lstLog Is Nothing Then Exit Sub

        lstLog.Items.Clear()
        For Each line In _liveLogLines
            lstLog.Items.Add(line)
        Next
        ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Formats each error as a block: header, source, output, message and a blank line. The header
    ''' depends on what is known. Index 3 of total 10 gives "Eintrag 3 von 10"; index 3 with total
    ''' 0, as the scan reports, gives "Eintrag 3"; index 0 gives the general-error header.
    ''' Afterwards it selects and shows the first line instead of scrolling to the end.
    ''' </summary>
    Private Sub RenderErrorLog()
        If lstLog Is Nothing Then Exit Sub

        lstLog.Items.Clear()

        For Each item In _operationErrors
            If item.CurrentIndex > 0 AndAlso item.TotalCount > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {item.CurrentIndex} von {item.TotalCount} ***")
            ElseIf item.CurrentIndex > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {item.CurrentIndex} ***")
            Else
                lstLog.Items.Add("*** Allgemeiner Fehler ***")
            End If
            lstLog.Items.Add($"Quelle: {SafeLogText(item.SourcePath)}")
            lstLog.Items.Add($"Ausgabe: {SafeLogText(item.OutputPath)}")
            lstLog.Items.Add($"Fehler: {SafeLogText(item.Message)}")
            lstLog.Items.Add(String.Empty)
        Next

        If lstLog.Items.Count > 0 Then
            lstLog.SelectedIndex = 0
            lstLog.ScrollIntoView(lstLog.Items(0))
        End If
    End Sub

    ''' <summary>
    ''' Worker for full validation. A key-less header scan first finds each envelope's offset and
    ''' length; then the archive is reopened and every entry is validated with a key built from its
    ''' header. kdfCache reuses derived keys for entries that share salt and KDF parameters. An
    ''' entry failure is recorded on the entry and reported, never thrown, so the remaining entries
    ''' are still checked. The cache is zeroed in Finally. Runs on a worker thread and reaches the
    ''' UI only through progress.
    ''' </summary>
    Private Function ValidateArchiveWorker(archivePath As String, keyContext As CurrentKeyContext, progress As IProgress(Of WorkProgressInfo)) As WorkerResult
        Dim result As New WorkerResult() With {
            .Entries = New List(Of ArchiveEntryScanInfo)(),
            .LogLines = New List(Of String)()
        }

        ReportLogLines(progress, New List(Of String) From {
        "=== Archivprüfung gestartet ===",
        "Datei: " & archivePath,
        "Archivstruktur wird gelesen ...",
        ""
    }, True)

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo() With {
            .StatusText = "Archivstruktur wird gelesen ...",
            .IsIndeterminate = True
        })
        End If

        ' Header-only pass with no key and no progress, used only to locate envelopes. An
        ' unreadable envelope ends that scan, so entries after it are not in the list.
        Dim scanResult = ScanArchiveEntries(archivePath, Nothing, False, Nothing)
        result.Entries = scanResult.Entries

        ReportLogLines(progress, New List(Of String) From {
        $"Archivstruktur gelesen. Einträge: {result.Entries.Count}",
        ""
    }, True)

        Dim okCount As Integer = 0
        Dim errorCount As Integer = 0
        Dim totalEntries = result.Entries.Count
        Dim completedEntries As Integer = 0
        Dim kdfCache As New List(Of CachedOldKey)()

        If progress IsNot Nothing Then
            ' A total of 0 or 1 is reported as indeterminate, and ApplyProgress also shows any
            ' total of one or less as indeterminate.
            progress.Report(New WorkProgressInfo() With {
            .StatusText = $"Prüfe 0 von {totalEntries} ...",
            .Current = 0,
            .Total = totalEntries,
            .IsIndeterminate = totalEntries <= 1
        })
        End If

        Try
            Using archiveStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                For Each entry In result.Entries
                    completedEntries += 1

                    If progress IsNot Nothing Then
                        progress.Report(New WorkProgressInfo() With {
                        .StatusText = $"Prüfe {completedEntries} von {totalEntries} ...",
                        .Current = completedEntries,
                        .Total = totalEntries,
                        .IsIndeterminate = totalEntries <= 1
                    })
                    End If

                    ReportArchiveEntryLog(progress, completedEntries, totalEntries, BuildEntryOutputText(entry), BuildEntrySizeText(entry), "-", "Prüfung gestartet", completedEntries > 1)

                    Dim key As Byte() = Nothing
                    Dim kdfStatus As String = "-"

                    Try
                        ' Entries recorded by a failed scan step have no header and no length.
                        ' They fail here with a structure error instead of being read.
                        If entry Is Nothing OrElse entry.Header Is Nothing OrElse entry.EnvelopeLength <= 0 Then
                            Throw New InvalidDataException("Archiv-Eintrag besitzt keine gültigen Streaminformationen.")
                        End If

                        Dim keyBuild = BuildKeyForHeaderCachedWithStatus(entry.Header, keyContext, kdfCache)
                        key = keyBuild.Key
                        kdfStatus = keyBuild.KdfStatus
                        archiveStream.Position = entry.Offset

                        ' The stream was positioned at the entry's offset just above. The third
                        ' argument is True here, while the scan and the post-rewrap check pass
                        ' False.
                        Dim validationResult = HeimdallCrypto.ValidateStream(archiveStream, key, True, False)

                        If validationResult IsNot Nothing AndAlso validationResult.IsSuccess Then
                            ' Validation must consume exactly the bytes the scan measured. A
                            ' different end position means the scan and the validation disagree on
                            ' the entry boundaries, and this is reported as a structure error.
                            Dim expectedEnvelopeEnd = entry.Offset + entry.EnvelopeLength
                            If archiveStream.Position <> expectedEnvelopeEnd Then
                                Throw New InvalidDataException("Archiveintrag endet nicht an der erwarteten Position.")
                            End If

                            ' Header and metadata from the keyed validation replace the
                            ' header-only scan data, so the grid can show names that were
                            ' encrypted before.
                            entry.Header = validationResult.Header
                            entry.Metadata = validationResult.Metadata
                            entry.Status = "OK"
                            entry.Message = "Inhalt vollständig geprüft"
                            okCount += 1

                            ReportArchiveEntryUpdateLog(progress, "Lesen: " & kdfStatus, "OK")
                        Else
                            entry.Status = BuildStatusFromValidation(If(validationResult Is Nothing, HeimdallCrypto.EnvelopeValidationStatus.StructureError, validationResult.Status))
                            entry.Message = If(validationResult Is Nothing, "Validierung fehlgeschlagen.", validationResult.Message)
                            errorCount += 1

                            ReportOperationError(progress, completedEntries, totalEntries, archivePath, BuildEntryOutputText(entry), entry.Message)
                            ReportArchiveEntryUpdateLog(progress, "Lesen: " & kdfStatus, "Fehler - " & entry.Message)
                        End If
                    Catch ex As Exception
                        entry.Status = BuildErrorStatus(ex)
                        entry.Message = ClassifyException(ex)
                        errorCount += 1

                        ReportOperationError(progress, completedEntries, totalEntries, archivePath, BuildEntryOutputText(entry), entry.Message)
                        ReportArchiveEntryUpdateLog(progress, "Lesen: " & kdfStatus, "Fehler - " & entry.Message)
                    Finally
                        ' The per-entry key is always a separate copy, since the cache and the
                        ' context keep their own arrays. Zeroing it here leaves the cache usable
                        ' for the next entry.
                        HeimdallCrypto.SecureZero(key)
                    End Try
                Next
            End Using
        Finally
            SecureZeroOldKeyCache(kdfCache)
        End Try

        result.SuccessCount = okCount
        result.ErrorCount = errorCount

        ReportLogLines(progress, New List(Of String) From {
        "",
        "=== Archivprüfung abgeschlossen ===",
        $"OK: {okCount} | Fehler: {errorCount}"
    }, True)

        Return result
    End Function

    ''' <summary>
    ''' Worker for the key change. After scanning the envelope boundaries, it decrypts each entry
    ''' with the old key and writes a re-encrypted envelope to a temporary file. The new envelope is
    ''' immediately read back and validated with the new key, and on any failure the temp file is
    ''' truncated back to the entry start. Only with zero errors is the temp file moved to the
    ''' target; otherwise it is deleted and the original stays. Errors are returned in the result
    ''' rather than thrown.
    ''' </summary>
    Private Function RewrapArchiveWorker(archivePath As String,
                                     oldKeyContext As CurrentKeyContext,
                                     newKeyContext As NewKeyContext,
                                     writeToOutputFolder As Boolean,
                                     outputFolder As String,
                                     progress As IProgress(Of WorkProgressInfo)) As WorkerResult
        Dim result As New WorkerResult() With {
        .Entries = New List(Of ArchiveEntryScanInfo)(),
        .LogLines = New List(Of String)()
    }

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo() With {
            .StatusText = "Archiv wird analysiert ...",
            .IsIndeterminate = True
        })
        End If

        Dim scanResult = ScanArchiveEntries(archivePath, Nothing, False, Nothing)
        result.Entries = scanResult.Entries

        ' An empty archive creates no temp file and changes nothing. The result has zero successes
        ' and zero errors, so the caller reports completion.
        If result.Entries.Count = 0 Then
            ReportLogLines(progress, New List(Of String) From {
            "Keine Einträge für den Schlüsselwechsel gefunden."
        }, True)
            Return result
        End If

        Dim targetArchivePath = BuildTargetArchivePath(archivePath, writeToOutputFolder, outputFolder)
        ' The temp file sits next to the target with ".tmp" appended: "data_rewrapped.hca.tmp" for
        ' a copy, or "data.hca.tmp" beside the source when updating in place. The final move
        ' therefore stays within one directory.
        Dim tempArchivePath = Path.Combine(Path.GetDirectoryName(targetArchivePath), Path.GetFileName(targetArchivePath) & ".tmp")
        Dim successCount As Integer = 0
        Dim errorCount As Integer = 0
        Dim totalEntries = result.Entries.Count
        Dim completedEntries As Integer = 0
        Dim oldKeyCache As New List(Of CachedOldKey)()

        ReportLogLines(progress, New List(Of String) From {
        "=== Archiv-Schlüsselwechsel gestartet ===",
        "Quelle: " & archivePath,
        "Ziel: " & targetArchivePath,
        "Modus: " & If(writeToOutputFolder, "Neue Archivkopie", "Direkt aktualisieren"),
        "Schutzmodus Ziel: " & GetProtectionModeLogText(newKeyContext),
        ""
    }, True)

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo() With {
            .StatusText = $"Schlüsselwechsel 0 von {totalEntries} ...",
            .Current = 0,
            .Total = totalEntries,
            .IsIndeterminate = totalEntries <= 1
        })
        End If

        Try
            ' Creates the target directory if needed, because opening the temp file would fail
            ' without it.
            Directory.CreateDirectory(Path.GetDirectoryName(tempArchivePath))

            Using sourceStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Opened for reading and writing, with no sharing, because each new envelope is
                ' read back for validation right after it is written.
                Using tempStream As New FileStream(tempArchivePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                    For Each entry In result.Entries
                        completedEntries += 1

                        If progress IsNot Nothing Then
                            progress.Report(New WorkProgressInfo() With {
                            .StatusText = $"Schlüsselwechsel {completedEntries} von {totalEntries} ...",
                            .Current = completedEntries,
                            .Total = totalEntries,
                            .IsIndeterminate = totalEntries <= 1
                        })
                        End If

                        Dim oldKeyStatus As String = "-"
                        Dim newKeyStatus As String = "-"
                        Dim entryDisplayText As String = BuildEntryOutputText(entry)
                        Dim entrySizeText As String = BuildEntrySizeText(entry)
                        ' Start offset of this entry in the temp file. It is used for the new
                        ' envelope's length, for reading the envelope back, and for truncating it
                        ' on failure.
                        Dim newEnvelopeStart As Long = tempStream.Position

                        ReportArchiveEntryLog(progress, completedEntries, totalEntries, entryDisplayText, entrySizeText, "-", "Gestartet", completedEntries > 1)

                        Dim oldKey As Byte() = Nothing
                        Dim newKey As NewKeyContext = Nothing

                        Try
                            If entry Is Nothing OrElse entry.Header Is Nothing OrElse entry.EnvelopeLength <= 0 Then
                                Throw New InvalidDataException("Archiv-Eintrag besitzt keine gültigen Streaminformationen.")
                            End If

                            Dim oldBuildResult = BuildKeyForHeaderCachedWithStatus(entry.Header, oldKeyContext, oldKeyCache)
                            oldKey = oldBuildResult.Key
                            oldKeyStatus = oldBuildResult.KdfStatus

                            ' In fast mode this returns the shared context holding the key derived
                            ' once. In secure mode it derives a new key and salt for this entry.
                            newKey = BuildNewKeyContextForEntry(newKeyContext)
                            If newKeyContext.UseFastMode Then
                                ' Log text only. In fast mode the first entry shows a new
                                ' derivation and later entries a reused key, although the
                                ' derivation itself happened in RequireNewKeyContext.
                                newKeyStatus = If(completedEntries <= 1, OperationLogHelper.KdfNew(), OperationLogHelper.KdfReused())
                            Else
                                newKeyStatus = OperationLogHelper.KdfNew()
                            End If

                            sourceStream.Position = entry.Offset
                            ' Reads the old envelope from its offset and appends the re-encrypted
                            ' one at the current temp position.
                            Dim rewrappedHeader = HeimdallCrypto.RewrapEnvelopeFromStream(sourceStream, tempStream, oldKey, newKey.Key, newKey.KdfInfo)
                            Dim expectedSourceEnd As Long = entry.Offset + entry.EnvelopeLength
                            ' The source must be read exactly up to the end the scan measured;
                            ' otherwise the entry boundaries are inconsistent and the entry fails.
                            If sourceStream.Position <> expectedSourceEnd Then
                                Throw New InvalidDataException("Quell-Archiveintrag endet nicht an der erwarteten Position.")
                            End If

                            Dim afterEntryPosition As Long = tempStream.Position
                            ' Example: a new envelope written from offset 1000 to 1480 has length
                            ' 480. A length of zero or less means nothing usable was written.
                            Dim newEntryLength As Long = afterEntryPosition - newEnvelopeStart
                            If newEntryLength <= 0 Then
                                Throw New InvalidDataException("Neu geschriebener Archiveintrag besitzt eine ungültige Länge.")
                            End If

                            ' Flushes buffered writes before seeking back, then validates the
                            ' freshly written bytes with the new key. A failed validation throws a
                            ' CryptographicException, so this entry counts as failed.
                            tempStream.Flush()
                            tempStream.Position = newEnvelopeStart
                            Dim newEntryValidation = HeimdallCrypto.ValidateStream(tempStream, newKey.Key, False, False)
                            If newEntryValidation Is Nothing OrElse Not newEntryValidation.IsSuccess Then
                                Dim validationMessage As String = If(newEntryValidation Is Nothing, "Eintrag konnte nach Rewrap nicht mit dem neuen Schlüssel geprüft werden.", newEntryValidation.Message)
                                Throw New CryptographicException(validationMessage)
                            End If
                            ' Validation must stop exactly where writing stopped. The position is
                            ' then restored so the next entry is appended there.
                            If tempStream.Position <> afterEntryPosition Then
                                Throw New InvalidDataException("Neu geschriebener Archiveintrag endet nicht an der erwarteten Position.")
                            End If
                            tempStream.Position = afterEntryPosition

                            ' The offsets now describe the entry in the new file, so the grid
                            ' shows positions that are valid for the written archive.
                            entry.Offset = newEnvelopeStart
                            entry.EnvelopeLength = newEntryLength
                            ' Uses the header read back from the temp file and falls back to the
                            ' one the rewrap call returned.
                            entry.Header = If(newEntryValidation.Header, rewrappedHeader)
                            entry.Metadata = newEntryValidation.Metadata
                            entry.Status = "Aktualisiert"
                            entry.Message = "Schutz erfolgreich aktualisiert"
                            successCount += 1

                            ReportArchiveEntryUpdateLog(progress, $"Lesen: {oldKeyStatus} / Schreiben: {newKeyStatus}", "OK")
                        Catch ex As Exception
                            ' Truncates the temp file to where this entry started, discarding
                            ' partial output. A failure here is swallowed so the original error is
                            ' still recorded. The loop then goes on, so every entry is checked,
                            ' although any error keeps the file from being used.
                            Try
                                tempStream.SetLength(newEnvelopeStart)
                                tempStream.Position = newEnvelopeStart
                            Catch
                            End Try

                            entry.Status = BuildErrorStatus(ex)
                            entry.Message = ClassifyException(ex)
                            errorCount += 1

                            ReportOperationError(progress, completedEntries, totalEntries, archivePath, entryDisplayText, entry.Message)
                            ReportArchiveEntryUpdateLog(progress, "Lesen: " & oldKeyStatus & " / Schreiben: " & newKeyStatus, "Fehler - " & entry.Message)
                        Finally
                            HeimdallCrypto.SecureZero(oldKey)
                            ' Only per-entry contexts from secure mode are zeroed here. The shared
                            ' fast-mode context is the same object as newKeyContext and must
                            ' survive for the following entries; the calling handler zeroes it.
                            If newKey IsNot Nothing AndAlso newKey IsNot newKeyContext Then SecureZeroNewKeyContext(newKey)
                        End Try
                    Next

                    ' Flush(True) asks the operating system to write the data through to disk
                    ' before the file is moved into place.
                    tempStream.Flush(True)
                End Using
            End Using

            ' Any entry error aborts by throwing into the Catch below, which deletes the temp
            ' file. The archive is therefore replaced only when every entry succeeded.
            If errorCount > 0 Then
                Throw New InvalidOperationException($"Der Archiv-Schlüsselwechsel wurde nicht übernommen, weil {errorCount} Fehler aufgetreten sind.")
            End If

            If writeToOutputFolder Then
                ' Checked again just before the move, because a file with that name may have
                ' appeared since BuildTargetArchivePath chose it, and File.Move throws when the
                ' destination exists.
                If File.Exists(targetArchivePath) Then targetArchivePath = EnsureUniquePath(targetArchivePath)
                File.Move(tempArchivePath, targetArchivePath)
            Else
                ' In-place replacement: the original becomes "<name>.bak", the temp file takes the
                ' original name, and the backup is deleted. If the second move or the delete
                ' fails, any file at the original path is removed and the backup is moved back
                ' before rethrowing, so the original archive is restored.
                Dim backupArchivePath As String = archivePath & ".bak"
                ' An older backup with the same name is removed first, because File.Move throws
                ' when the destination exists.
                If File.Exists(backupArchivePath) Then File.Delete(backupArchivePath)
                File.Move(archivePath, backupArchivePath)
                Try
                    File.Move(tempArchivePath, archivePath)
                    File.Delete(backupArchivePath)
                Catch
                    If File.Exists(archivePath) Then File.Delete(archivePath)
                    If File.Exists(backupArchivePath) Then File.Move(backupArchivePath, archivePath)
                    Throw
                End Try

                targetArchivePath = archivePath
            End If

            result.TargetArchivePath = targetArchivePath
            result.SuccessCount = successCount
            result.ErrorCount = errorCount

            ReportLogLines(progress, New List(Of String) From {
            "",
            "=== Archiv-Schlüsselwechsel abgeschlossen ===",
            $"Erfolgreich: {successCount}",
            $"Fehler: {errorCount}",
            $"Gesamt: {successCount + errorCount}",
            "Ausgabe: " & targetArchivePath
        }, True)
        Catch ex As Exception
            ' ErrorCount is forced to at least 1, so a failure after all entries succeeded, such
            ' as a failed move, still makes the caller report an abort. When entry errors were
            ' already reported, no extra general error is added.
            result.SuccessCount = successCount
            result.ErrorCount = If(errorCount = 0, 1, errorCount)

            If errorCount = 0 Then
                ReportOperationError(progress, 0, 0, archivePath, targetArchivePath, ex.Message)
            End If

            ReportLogLines(progress, New List(Of String) From {
            "",
            "=== Archiv-Schlüsselwechsel abgebrochen ===",
            $"Bis zum Abbruch verarbeitet: {successCount}",
            $"Fehler: {result.ErrorCount}",
            "Grund: " & ex.Message,
            "Hinweis: Das Originalarchiv wurde nicht ersetzt."
        }, True)

            ' Tries to remove the temp file and ignores any failure to delete it, so a second
            ' exception cannot replace the returned result.
            Try
                If File.Exists(tempArchivePath) Then File.Delete(tempArchivePath)
            Catch
            End Try
        Finally
            SecureZeroOldKeyCache(oldKeyCache)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Walks the archive from start to end, one envelope at a time, recording offset, length,
    ''' header and status. With a key context each envelope is validated, which also moves the
    ''' stream past it on success. Without a key, or after a failed validation, the stream is reset
    ''' to the envelope start and SkipEnvelopeFromStream moves past it. With verbose set, each entry
    ''' and each error goes to the log. The first envelope that cannot be read ends the scan.
    ''' </summary>
    Private Function ScanArchiveEntries(archivePath As String,
                                    keyContext As CurrentKeyContext,
                                    verbose As Boolean,
                                    progress As IProgress(Of WorkProgressInfo)) As ScanResult
        Dim result As New ScanResult() With {
        .Entries = New List(Of ArchiveEntryScanInfo)(),
        .LogLines = New List(Of String)()
    }

        Dim kdfCache As New List(Of CachedOldKey)()

        Try
            Using archiveStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim index As Integer = 0

                If verbose Then
                    ReportLogLines(progress, New List(Of String) From {
                    "=== Archivanalyse gestartet ===",
                    "Datei: " & archivePath,
                    "Größe: " & FormatByteSize(archiveStream.Length),
                    ""
                    }, True)
                End If

                If progress IsNot Nothing Then
                    progress.Report(New WorkProgressInfo() With {
                    .StatusText = "Archiv wird analysiert ...",
                    .IsIndeterminate = True
                })
                End If

                ' The loop ends when the position reaches the file length. Each iteration must
                ' move the position forward, which the length check below enforces.
                Do While archiveStream.Position < archiveStream.Length
                    Dim envelopeStart As Long = archiveStream.Position
                    index += 1

                    If progress IsNot Nothing Then
                        progress.Report(New WorkProgressInfo() With {
                        .StatusText = $"Analysiere Eintrag {index} ...",
                        .IsIndeterminate = True
                    })
                    End If

                    Try
                        ' Every branch below resets the position to envelopeStart before reading
                        ' or skipping the envelope, so nothing depends on where this peek leaves
                        ' the stream.
                        Dim header = HeimdallCrypto.PeekHeaderFromStream(archiveStream)
                        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                        Dim entryStatus As String = "Nur Header"
                        Dim entryMessage As String = "Header lesbar"
                        Dim kdfStatus As String = "nicht geprüft"

                        If keyContext IsNot Nothing Then
                            Dim key As Byte() = Nothing

                            Try
                                Dim keyBuildResult = BuildKeyForHeaderCachedWithStatus(header, keyContext, kdfCache)
                                key = keyBuildResult.Key
                                kdfStatus = keyBuildResult.KdfStatus
                                archiveStream.Position = envelopeStart
                                Dim validationResult = HeimdallCrypto.ValidateStream(archiveStream, key, False, False)

                                ' After a missing or failed validation the stream position is
                                ' unknown, so the envelope is skipped from its start to find the
                                ' next one.
                                If validationResult Is Nothing Then
                                    entryStatus = BuildStatusFromValidation(HeimdallCrypto.EnvelopeValidationStatus.StructureError)
                                    entryMessage = "Validierung fehlgeschlagen."
                                    archiveStream.Position = envelopeStart
                                    HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)
                                Else
                                    metadata = validationResult.Metadata
                                    entryStatus = BuildStatusFromValidation(validationResult.Status)
                                    entryMessage = validationResult.Message

                                    If Not validationResult.IsSuccess Then
                                        archiveStream.Position = envelopeStart
                                        HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)
                                    End If
                                End If
                            Catch ex As Exception
                                archiveStream.Position = envelopeStart
                                HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)
                                entryStatus = BuildErrorStatus(ex)
                                entryMessage = ClassifyException(ex)
                            Finally
                                HeimdallCrypto.SecureZero(key)
                            End Try
                        Else
                            archiveStream.Position = envelopeStart
                            HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)

                            If header.HasEncryptedMetadata Then
                                entryMessage = "Metadaten verschlüsselt / kein Passwort"
                                kdfStatus = "kein Schlüssel"
                            Else
                                entryMessage = "Keine Metadaten"
                                kdfStatus = "nicht nötig"
                            End If
                        End If

                        ' The length is how far validating or skipping advanced the stream. Zero
                        ' or less would make the loop read the same place again, so it is treated
                        ' as corrupt data.
                        Dim envelopeLength As Long = archiveStream.Position - envelopeStart

                        If envelopeLength <= 0 Then
                            Throw New InvalidDataException("Archiveintrag besitzt eine ungültige Länge.")
                        End If

                        Dim entry As New ArchiveEntryScanInfo() With {
                        .Index = index,
                        .Offset = envelopeStart,
                        .EnvelopeLength = envelopeLength,
                        .Header = header,
                        .Metadata = metadata,
                        .Status = entryStatus,
                        .Message = entryMessage
                    }

                        result.Entries.Add(entry)

                        If verbose Then
                            ' Status texts containing "Fehler" in any letter case, such as
                            ' "Struktur-Fehler" or "Metadatenfehler", are reported as errors.
                            ' "Metadaten OK" and "Nur Header" are not.
                            If Not String.IsNullOrWhiteSpace(entry.Status) AndAlso entry.Status.IndexOf("Fehler", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                ReportOperationError(progress, index, 0, archivePath, BuildEntryOutputText(entry), entry.Message)
                            End If

                            ReportArchiveEntryLog(progress, index, 0, BuildEntryOutputText(entry), BuildEntrySizeText(entry), kdfStatus, entryStatus & " - " & entryMessage, index > 1)
                        End If
                    Catch ex As Exception
                        ' Even a failing envelope gets an entry, without header or length, so the
                        ' grid shows where reading stopped. The later workers reject such entries.
                        Dim entry As New ArchiveEntryScanInfo() With {
                        .Index = index,
                        .Offset = envelopeStart,
                        .Status = BuildErrorStatus(ex),
                        .Message = ClassifyException(ex)
                    }

                        result.Entries.Add(entry)

                        If verbose Then
                            ReportOperationError(progress, index, 0, archivePath, $"Archiveintrag {index}", entry.Message)
                            ReportArchiveEntryLog(progress, index, 0, $"Archiveintrag {index}", "-", "-", "Fehler - " & entry.Message, index > 1)
                        End If

                        ' After an exception the start of the next envelope cannot be determined,
                        ' so the scan stops and later entries are not listed.
                        Exit Do
                    End Try
                Loop
            End Using
        Finally
            ' Zeroes any keys derived during a keyed scan, whether the loop finished or threw.
            SecureZeroOldKeyCache(kdfCache)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Final check of the archive path before work starts. Unlike the readiness check, it also
    ''' requires the ".hca" extension, compared case-insensitively.
    ''' </summary>
    Private Function RequireArchivePath() As String
        Dim archivePath As String = txtFile.Text.Trim()

        If String.IsNullOrWhiteSpace(archivePath) Then
            Throw New InvalidOperationException("Bitte ein Archiv auswählen.")
        End If

        If Not File.Exists(archivePath) Then
            Throw New FileNotFoundException("Archiv wurde nicht gefunden.", archivePath)
        End If

        If Not String.Equals(Path.GetExtension(archivePath), ".hca", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Für den Archiv-Schlüsselwechsel sind nur HCA-Dateien erlaubt.")
        End If

        Return archivePath
    End Function

    ''' <summary>
    ''' Returns the trimmed output folder after confirming that a file can be created in it, and
    ''' throws with a user message otherwise.
    ''' </summary>
    Private Function RequireOutputFolder() As String
        Dim folder As String = txtOutputFolder.Text.Trim()

        If String.IsNullOrWhiteSpace(folder) Then
            Throw New InvalidOperationException("Bitte einen Ausgabeordner auswählen.")
        End If

        EnsureOutputFolderWritable(folder)

        Return folder
    End Function

    ''' <summary>
    ''' Tests write access by creating the folder if needed and writing one byte to a uniquely named
    ''' probe file opened with CreateNew, so no existing file is overwritten. Access and I/O errors
    ''' become an InvalidOperationException whose message includes the full folder path. The probe
    ''' file is deleted in Finally, and delete errors are ignored.
    ''' </summary>
    Private Shared Sub EnsureOutputFolderWritable(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Der Ausgabeordner ist ungültig.")
        End If

        Dim resolvedFolderPath As String = Path.GetFullPath(folderPath)
        Dim testFilePath As String = Path.Combine(resolvedFolderPath, $".heimdall_write_test_{Guid.NewGuid():N}.tmp")

        Try
            If Not Directory.Exists(resolvedFolderPath) Then Directory.CreateDirectory(resolvedFolderPath)

            Using stream As New FileStream(testFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                stream.WriteByte(0)
            End Using
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException($"Keine Schreibberechtigung für den Ausgabeordner:{Environment.NewLine}{resolvedFolderPath}", ex)
        Catch ex As IOException
            Throw New InvalidOperationException($"Der Ausgabeordner kann nicht beschrieben werden:{Environment.NewLine}{resolvedFolderPath}{Environment.NewLine}{ex.Message}", ex)
        Finally
            Try
                If File.Exists(testFilePath) Then File.Delete(testFilePath)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds the key material for opening the current archive. Profile mode takes a copy of the
    ''' 32-byte session key plus the profile's default file password bytes. Manual mode keeps the
    ''' typed password and its UTF-8 bytes. With requireKey False, missing input returns Nothing so
    ''' a scan can run header-only; with True it throws a user message. The caller owns the result
    ''' and must zero it with SecureZeroKeyContext.
    ''' </summary>
    Private Function BuildCurrentKeyContext(requireKey As Boolean) As CurrentKeyContext
        If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked.GetValueOrDefault(False) Then
            If Not SessionManager.IsLoggedIn Then
                If requireKey Then Throw New InvalidOperationException("Es ist kein Profil-Standardpasswort verfügbar. Bitte ein Profil anmelden oder das Passwort manuell eingeben.")
                Return Nothing
            End If
            Dim loginKey = SessionManager.GetCurrentKeyCopy()
            If loginKey Is Nothing OrElse loginKey.Length <> 32 Then
                ' An unusable key copy is zeroed before it is dropped.
                HeimdallCrypto.SecureZero(loginKey)
                If requireKey Then Throw New InvalidOperationException("Der Profil-Schlüssel ist ungültig.")
                Return Nothing
            End If
            Dim passwordBytes As Byte() = SessionManager.GetDefaultFilePasswordBytes()
            If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then HeimdallCrypto.SecureZero(passwordBytes)
            Return New CurrentKeyContext With {.UseLoginKey = True, .LoginKey = loginKey, .PasswordBytes = passwordBytes}
        End If
        Dim manualPassword As String = If(txtPassword Is Nothing, String.Empty, txtPassword.Password)
        If String.IsNullOrWhiteSpace(manualPassword) Then
            If requireKey Then Throw New InvalidOperationException("Bitte das aktuelle Passwort eingeben.")
            Return Nothing
        End If
        ' The UTF-8 bytes, not the string, feed the key derivation for password-protected entries.
        ' Five ASCII characters become five bytes, while characters such as umlauts take two bytes
        ' each.
        Return New CurrentKeyContext With {.UseLoginKey = False, .ManualPassword = manualPassword, .PasswordBytes = System.Text.Encoding.UTF8.GetBytes(manualPassword)}
    End Function

    ''' <summary>
    ''' Checks the new password again and builds the target key context. Fast mode derives one key
    ''' with its salt right away, shared by all entries. Secure mode stores only the password, so
    ''' BuildNewKeyContextForEntry derives a fresh key for each entry. The repeat is compared
    ''' ordinally, as in the readiness check.
    ''' </summary>
    Private Function RequireNewKeyContext() As NewKeyContext
        Dim newPassword As String = If(txtNewPassword Is Nothing, String.Empty, txtNewPassword.Password)
        Dim newPasswordRepeat As String = If(txtNewPasswordRepeat Is Nothing, String.Empty, txtNewPasswordRepeat.Password)
        Dim useFastMode As Boolean = ShouldUseFastMode()
        If String.IsNullOrWhiteSpace(newPassword) Then Throw New InvalidOperationException("Bitte ein neues Passwort eingeben.")
        If Not String.Equals(newPassword, newPasswordRepeat, StringComparison.Ordinal) Then Throw New InvalidOperationException("Das neue Passwort und die Wiederholung stimmen nicht überein.")
        Dim context As NewKeyContext
        If useFastMode Then
            context = CreateDerivedNewKeyContext(newPassword, True)
        Else
            context = New NewKeyContext With {
                .ManualPassword = newPassword,
                .UseFastMode = False
            }
        End If
        Return context
    End Function

    Private Function ShouldUseFastMode() As Boolean
        Return rbFastMode IsNot Nothing AndAlso rbFastMode.IsChecked.GetValueOrDefault(False)
    End Function

    ''' <summary>
    ''' Text for the start of the log, naming the target protection mode that will run.
    ''' </summary>
    Private Function GetProtectionModeLogText(newKeyContext As NewKeyContext) As String
        If newKeyContext IsNot Nothing AndAlso newKeyContext.UseFastMode Then
            Return "Schnellmodus (1x Argon2id für alle neu geschriebenen Archiveinträge)"
        End If

        Return "Maximalmodus (neuer Argon2id-Key pro Archiveintrag)"
    End Function

    ''' <summary>
    ''' Returns the key context for one entry. Fast mode returns the base context itself after
    ''' checking that it holds a 32-byte key and KDF info; callers tell it apart by reference.
    ''' Secure mode derives a new context from the stored password, which the caller must zero after
    ''' the entry.
    ''' </summary>
    Private Function BuildNewKeyContextForEntry(baseContext As NewKeyContext) As NewKeyContext
        If baseContext Is Nothing Then Throw New InvalidOperationException("Neuer Schlüsselkontext fehlt.")
        If baseContext.UseFastMode Then
            If baseContext.Key Is Nothing OrElse baseContext.Key.Length <> 32 OrElse baseContext.KdfInfo Is Nothing Then
                Throw New CryptographicException("Der Schnellmodus-Schlüssel ist ungültig.")
            End If
            Return baseContext
        End If
        If String.IsNullOrWhiteSpace(baseContext.ManualPassword) Then Throw New InvalidOperationException("Bitte ein neues Passwort eingeben.")
        Return CreateDerivedNewKeyContext(baseContext.ManualPassword, False)
    End Function

    ''' <summary>
    ''' Obtains a new key with fresh KDF parameters and salt from KeyDerivationService and packages
    ''' them as a key plus KDF header info for writing. A key that is not 32 bytes long or a salt
    ''' shorter than 16 bytes is rejected; on a bad salt the key is zeroed before throwing. KdfInfo
    ''' receives a clone of the salt, and the service's own salt array is zeroed afterwards, so the
    ''' context holds the only copy.
    ''' </summary>
    Private Function CreateDerivedNewKeyContext(newPassword As String, useFastMode As Boolean) As NewKeyContext
        Dim derivedKey = KeyDerivationService.CreateDerivedKey(newPassword)

        If derivedKey Is Nothing OrElse derivedKey.Key Is Nothing OrElse derivedKey.Key.Length <> 32 Then
            Throw New CryptographicException("Der neue Schlüssel konnte nicht korrekt abgeleitet werden.")
        End If

        Dim derivedSalt As Byte()
        If derivedKey.Salt Is Nothing OrElse derivedKey.Salt.Length < 16 Then
            HeimdallCrypto.SecureZero(derivedKey.Key)
            Throw New CryptographicException("KDF-Salt für den neuen Schlüssel ist ungültig.")
        End If

        Dim newKeyContext As New NewKeyContext() With {
        .Key = derivedKey.Key,
        .UseFastMode = useFastMode
    }
        newKeyContext.KdfInfo = New HeimdallCrypto.KdfHeaderInfo() With {
        .KdfName = "Argon2id",
        .MemoryKiB = derivedKey.MemoryKiB,
        .Iterations = derivedKey.Iterations,
        .Parallelism = derivedKey.Parallelism,
        .Salt = CType(derivedKey.Salt.Clone(), Byte())
    }
        derivedSalt = derivedKey.Salt
        HeimdallCrypto.SecureZero(derivedSalt)

        Return newKeyContext
    End Function

    ''' <summary>
    ''' Cached key lookup like BuildKeyForHeaderCachedWithStatus, but without the status text.
    ''' Entries using the profile key get a copy of the login key; password entries get a derived or
    ''' cached key. A cache hit returns a clone, so callers may zero what they receive.
    ''' </summary>
    Private Function BuildKeyForHeaderCached(header As HeimdallCrypto.HeaderInfo,
                                        keyContext As CurrentKeyContext,
                                        oldKeyCache As List(Of CachedOldKey)) As Byte()
        If header Is Nothing Then Throw New InvalidDataException("Header fehlt.")
        If keyContext Is Nothing Then Throw New InvalidOperationException("Kein Schlüsselkontext verfügbar.")
        If oldKeyCache Is Nothing Then Return BuildKeyForHeader(header, keyContext)

        If header.KeyMode = HeimdallCrypto.KeySourceMode.LoginDerivedKey Then
            If keyContext.LoginKey Is Nothing OrElse keyContext.LoginKey.Length <> 32 Then
                Throw New InvalidOperationException("Dieser Eintrag erwartet den Profil-Schlüssel.")
            End If

            Return CType(keyContext.LoginKey.Clone(), Byte())
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Unbekannter Key-Modus.")
        End If

        If keyContext.PasswordBytes Is Nothing OrElse keyContext.PasswordBytes.Length = 0 Then
            Throw New InvalidOperationException("Dieser Eintrag erwartet ein manuelles Passwort.")
        End If

        ValidateKdfHeader(header)

        For Each cached In oldKeyCache
            If CachedOldKeyMatchesHeader(cached, header) Then Return CType(cached.Key.Clone(), Byte())
        Next

        ' The cache keeps its own clone and the caller gets the original array, so zeroing one
        ' does not affect the other.
        Dim derivedKey = KeyDerivationService.DeriveKey(keyContext.PasswordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
        oldKeyCache.Add(New CachedOldKey() With {
        .KeyMode = header.KeyMode,
        .Key = CType(derivedKey.Clone(), Byte()),
        .KdfSalt = CType(header.KdfSalt.Clone(), Byte()),
        .KdfMemoryKiB = header.KdfMemoryKiB,
        .KdfIterations = header.KdfIterations,
        .KdfParallelism = header.KdfParallelism
    })
        Return derivedKey
    End Function

    ''' <summary>
    ''' Builds the key that decrypts one entry from its header and reports for the log how the key
    ''' was obtained. Entries using the profile key get a clone of that key. Argon2id password
    ''' entries need password bytes and valid KDF parameters; they reuse a cached key when salt and
    ''' parameters match, and otherwise derive a key and cache it. Every returned key is a separate
    ''' array the caller must zero. Without a cache the key is always derived.
    ''' </summary>
    Private Function BuildKeyForHeaderCachedWithStatus(header As HeimdallCrypto.HeaderInfo,
                                                       keyContext As CurrentKeyContext,
                                                       oldKeyCache As List(Of CachedOldKey)) As KeyBuildResult
        If header Is Nothing Then Throw New InvalidDataException("Header fehlt.")
        If keyContext Is Nothing Then Throw New InvalidOperationException("Kein Schlüsselkontext verfügbar.")
        If oldKeyCache Is Nothing Then Return New KeyBuildResult() With {.Key = BuildKeyForHeader(header, keyContext), .KdfStatus = OperationLogHelper.KdfNew()}

        If header.KeyMode = HeimdallCrypto.KeySourceMode.LoginDerivedKey Then
            If keyContext.LoginKey Is Nothing OrElse keyContext.LoginKey.Length <> 32 Then
                Throw New InvalidOperationException("Dieser Eintrag erwartet den Profil-Schlüssel.")
            End If

            Return New KeyBuildResult() With {.Key = CType(keyContext.LoginKey.Clone(), Byte()), .KdfStatus = OperationLogHelper.KdfNotNeededLoginKey()}
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Unbekannter Key-Modus.")
        End If

        If keyContext.PasswordBytes Is Nothing OrElse keyContext.PasswordBytes.Length = 0 Then
            Throw New InvalidOperationException("Dieser Eintrag erwartet ein manuelles Passwort.")
        End If

        ValidateKdfHeader(header)

        For Each cached In oldKeyCache
            ' Example: ten entries written with the same salt and parameters cost one derivation,
            ' and entries two to ten get clones marked as reused.
            If CachedOldKeyMatchesHeader(cached, header) Then Return New KeyBuildResult() With {.Key = CType(cached.Key.Clone(), Byte()), .KdfStatus = OperationLogHelper.KdfReused()}
        Next

        Dim derivedKey = KeyDerivationService.DeriveKey(keyContext.PasswordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
        oldKeyCache.Add(New CachedOldKey() With {.KeyMode = header.KeyMode, .Key = CType(derivedKey.Clone(), Byte()), .KdfSalt = CType(header.KdfSalt.Clone(), Byte()), .KdfMemoryKiB = header.KdfMemoryKiB, .KdfIterations = header.KdfIterations, .KdfParallelism = header.KdfParallelism})
        Return New KeyBuildResult() With {.Key = derivedKey, .KdfStatus = OperationLogHelper.KdfNew()}
    End Function

    ''' <summary>
    ''' Matches a cached key to a header only for Argon2id password entries with identical memory,
    ''' iterations, parallelism and salt. A cached key that is not 32 bytes long never matches. The
    ''' salt lengths are compared first because FixedTimeEquals needs equal lengths, then the salt
    ''' bytes are compared in constant time.
    ''' </summary>
    Private Function CachedOldKeyMatchesHeader(cached As CachedOldKey, header As HeimdallCrypto.HeaderInfo) As Boolean
        If cached Is Nothing OrElse header Is Nothing Then Return False
        If cached.Key Is Nothing OrElse cached.Key.Length <> 32 Then Return False
        If cached.KeyMode <> header.KeyMode Then Return False
        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Return False
        If cached.KdfMemoryKiB <> header.KdfMemoryKiB Then Return False
        If cached.KdfIterations <> header.KdfIterations Then Return False
        If cached.KdfParallelism <> header.KdfParallelism Then Return False
        If cached.KdfSalt Is Nothing OrElse header.KdfSalt Is Nothing Then Return False
        If cached.KdfSalt.Length <> header.KdfSalt.Length Then Return False

        Return CryptographicOperations.FixedTimeEquals(cached.KdfSalt, header.KdfSalt)
    End Function

    ''' <summary>
    ''' Rejects headers whose salt is shorter than 16 bytes or whose KDF parameters are zero or
    ''' negative, before they reach the derivation.
    ''' </summary>
    Private Sub ValidateKdfHeader(header As HeimdallCrypto.HeaderInfo)
        If header.KdfSalt Is Nothing OrElse header.KdfSalt.Length < 16 Then
            Throw New InvalidDataException("KDF-Salt im Header ist ungültig.")
        End If

        If header.KdfMemoryKiB <= 0 OrElse header.KdfIterations <= 0 OrElse header.KdfParallelism <= 0 Then
            Throw New InvalidDataException("KDF-Parameter im Header sind ungültig.")
        End If
    End Sub

    ''' <summary>
    ''' Zeroes each cached key and salt, drops the references and empties the list. Null entries are
    ''' skipped.
    ''' </summary>
    Private Sub SecureZeroOldKeyCache(oldKeyCache As List(Of CachedOldKey))
        If oldKeyCache Is Nothing Then Exit Sub

        For Each cached In oldKeyCache
            If cached Is Nothing Then Continue For
            HeimdallCrypto.SecureZero(cached.Key)
            HeimdallCrypto.SecureZero(cached.KdfSalt)
            cached.Key = Nothing
            cached.KdfSalt = Nothing
        Next

        oldKeyCache.Clear()
    End Sub

    ''' <summary>
    ''' Uncached variant with the same mode checks as the cached version, but every call for a
    ''' password entry runs a full derivation.
    ''' </summary>
    Private Function BuildKeyForHeader(header As HeimdallCrypto.HeaderInfo, keyContext As CurrentKeyContext) As Byte()
        If header Is Nothing Then Throw New InvalidDataException("Header fehlt.")
        If keyContext Is Nothing Then Throw New InvalidOperationException("Kein Schlüsselkontext verfügbar.")

        If header.KeyMode = HeimdallCrypto.KeySourceMode.LoginDerivedKey Then
            If keyContext.LoginKey Is Nothing OrElse keyContext.LoginKey.Length <> 32 Then
                Throw New InvalidOperationException("Dieser Eintrag erwartet den Profil-Schlüssel.")
            End If

            Return CType(keyContext.LoginKey.Clone(), Byte())
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Unbekannter Key-Modus.")
        End If

        If keyContext.PasswordBytes Is Nothing OrElse keyContext.PasswordBytes.Length = 0 Then
            Throw New InvalidOperationException("Dieser Eintrag erwartet ein manuelles Passwort.")
        End If

        ValidateKdfHeader(header)

        Return KeyDerivationService.DeriveKey(keyContext.PasswordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
    End Function

    ''' <summary>
    ''' ByRef, so the caller's variable is set to Nothing after zeroing, and a second call, for
    ''' example from a later Finally, returns at once. The manual password string can only be
    ''' dropped, not zeroed.
    ''' </summary>
    Private Sub SecureZeroKeyContext(ByRef keyContext As CurrentKeyContext)
        If keyContext Is Nothing Then Exit Sub

        HeimdallCrypto.SecureZero(keyContext.LoginKey)
        HeimdallCrypto.SecureZero(keyContext.PasswordBytes)
        keyContext.ManualPassword = Nothing
        keyContext = Nothing
    End Sub

    ''' <summary>
    ''' Zeroes the key and the salt inside KdfInfo, then clears the references. ByRef also sets the
    ''' caller's variable to Nothing.
    ''' </summary>
    Private Sub SecureZeroNewKeyContext(ByRef newKeyContext As NewKeyContext)
        If newKeyContext Is Nothing Then Exit Sub

        HeimdallCrypto.SecureZero(newKeyContext.Key)
        If newKeyContext.KdfInfo IsNot Nothing Then
            Dim kdfSalt As Byte() = newKeyContext.KdfInfo.Salt
            HeimdallCrypto.SecureZero(kdfSalt)
            newKeyContext.KdfInfo = Nothing
        End If

        newKeyContext.ManualPassword = Nothing
        newKeyContext = Nothing
    End Sub

    ''' <summary>
    ''' When updating in place, the target is the source itself. For a copy it is
    ''' "&lt;name&gt;_rewrapped.hca" in the output folder, numbered if taken: "data.hca" becomes
    ''' "data_rewrapped.hca", or "data_rewrapped_1.hca" if that name already exists.
    ''' </summary>
    Private Function BuildTargetArchivePath(sourceArchivePath As String,
                                        writeToOutputFolder As Boolean,
                                        outputFolder As String) As String
        If Not writeToOutputFolder Then Return sourceArchivePath

        If String.IsNullOrWhiteSpace(outputFolder) Then
            Throw New InvalidOperationException("Bitte einen Ausgabeordner auswählen.")
        End If

        Dim targetFileName As String = Path.GetFileNameWithoutExtension(sourceArchivePath) & "_rewrapped.hca"
        Return EnsureUniquePath(Path.Combine(outputFolder, targetFileName))
    End Function

    ''' <summary>
    ''' Appends "_1", "_2" and so on before the extension until no file with that name exists. If
    ''' "a.hca" and "a_1.hca" exist, the result is "a_2.hca". A free path is returned unchanged.
    ''' </summary>
    Private Function EnsureUniquePath(pathValue As String) As String
        If Not File.Exists(pathValue) Then Return pathValue

        Dim directoryPath As String = Path.GetDirectoryName(pathValue)
        Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(pathValue)
        Dim fileExtension As String = Path.GetExtension(pathValue)
        Dim index As Integer = 1
        Dim candidatePath As String

        Do
            candidatePath = Path.Combine(directoryPath, $"{fileNameWithoutExtension}_{index}{fileExtension}")
            index += 1
        Loop While File.Exists(candidatePath)

        Return candidatePath
    End Function

    ''' <summary>
    ''' Maps a validation status to the German status text shown in the grid; any other value gives
    ''' the plain "Fehler".
    ''' </summary>
    Private Function BuildStatusFromValidation(status As HeimdallCrypto.EnvelopeValidationStatus) As String
        Select Case status
            Case HeimdallCrypto.EnvelopeValidationStatus.Ok
                Return "Metadaten OK"
            Case HeimdallCrypto.EnvelopeValidationStatus.StructureError
                Return "Struktur-Fehler"
            Case HeimdallCrypto.EnvelopeValidationStatus.KeyOrWrapError
                Return "Key/Wrap-Fehler"
            Case HeimdallCrypto.EnvelopeValidationStatus.HeaderError
                Return "Header-Fehler"
            Case HeimdallCrypto.EnvelopeValidationStatus.MetadataError
                Return "Metadatenfehler"
            Case HeimdallCrypto.EnvelopeValidationStatus.ContentError
                Return "Inhaltsfehler"
            Case Else
                Return "Fehler"
        End Select
    End Function

    ''' <summary>
    ''' Turns exception types into short user messages, and other exceptions keep their own message.
    ''' FileNotFoundException derives from IOException, so it gets the file access text.
    ''' </summary>
    Private Function ClassifyException(ex As Exception) As String
        If TypeOf ex Is CryptographicException Then Return "Passwort falsch oder Eintrag manipuliert"
        If TypeOf ex Is InvalidDataException Then Return "Header oder Datenstruktur beschädigt"
        If TypeOf ex Is IOException Then Return "Datei konnte nicht gelesen oder geschrieben werden"
        Return ex.Message
    End Function

    ''' <summary>
    ''' Counterpart to ClassifyException for the status column, checking the exception types in the
    ''' same order.
    ''' </summary>
    Private Function BuildErrorStatus(ex As Exception) As String
        If TypeOf ex Is CryptographicException Then Return "Kryptografiefehler"
        If TypeOf ex Is InvalidDataException Then Return "Struktur-Fehler"
        If TypeOf ex Is IOException Then Return "Dateizugriffsfehler"
        Return "Fehler"
    End Function

    ''' <summary>
    ''' Builds rich tooltips for the static controls once, at construction. The archive-content
    ''' toggle gets its tooltip in UpdateArchiveContentToggleButton, because that text changes with
    ''' the state.
    ''' </summary>
    Private Sub ApplyStaticToolTips()
        SetHeimdallToolTip(btnScan, "Archiv analysieren", "Liest die Struktur des HCA-Archivs ein und zeigt die erkannten Einträge an. Eine vollständige Inhaltsprüfung erfolgt über 'Archiv prüfen'.")
        SetHeimdallToolTip(btnValidateArchive, "Archiv prüfen", "Prüft alle Archiveinträge mit dem gewählten aktuellen Schutz und meldet beschädigte oder nicht lesbare Einträge.")
        SetHeimdallToolTip(btnShowAllLog, "Alle Protokolleinträge", "Zeigt alle Meldungen des aktuellen Protokolls an.")
        SetHeimdallToolTip(btnShowErrorLog, "Fehler anzeigen", "Zeigt nur die während des aktuellen Vorgangs erfassten Fehler an.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren", "Entfernt alle aktuell angezeigten Protokolleinträge und Fehlerhinweise.")

        SetHeimdallToolTip(rbUseLoginPassword, "Profil-Standardpasswort verwenden", "Verwendet den Schutz des angemeldeten Profils zum Öffnen des bestehenden Archivs.")
        SetHeimdallToolTip(rbUseManualPassword, "Passwort manuell eingeben", "Verwendet ein manuell eingegebenes Passwort zum Öffnen des bestehenden Archivs.")
        SetHeimdallToolTip(txtPassword, "Aktuelles Passwort", "Passwort, mit dem das bestehende Archiv geschützt ist. Es wird nur bei manueller Passworteingabe verwendet.")
        SetHeimdallToolTip(txtCurrentPasswordVisible, "Aktuelles Passwort anzeigen", "Zeigt das aktuelle Passwort bei Bedarf lesbar an.")
        SetHeimdallToolTip(btnToggleCurrentPassword, "Aktuelles Passwort anzeigen oder verbergen", "Schaltet die Klartextanzeige des aktuellen Passworts um.")

        SetHeimdallToolTip(txtNewPassword, "Neues Passwort", "Legt das Passwort fest, mit dem das Archiv nach dem Schlüsselwechsel geschützt wird.")
        SetHeimdallToolTip(txtNewPasswordVisible, "Neues Passwort anzeigen", "Zeigt das neue Passwort bei Bedarf lesbar an.")
        SetHeimdallToolTip(btnToggleNewPassword, "Neues Passwort anzeigen oder verbergen", "Schaltet die Klartextanzeige für das neue Passwort um.")
        SetHeimdallToolTip(btnGenerateNewPassword, "Passwortgenerator öffnen", "Öffnet den vollständigen Heimdall-Generator. Automatisch einfügen übernimmt das neue Passwort und seine Wiederholung.")
        SetHeimdallToolTip(txtNewPasswordRepeat, "Neues Passwort wiederholen", "Wiederholt das neue Passwort und verhindert einen unbeabsichtigten Schlüsselwechsel mit einem Tippfehler.")
        SetHeimdallToolTip(txtNewPasswordRepeatVisible, "Passwortwiederholung anzeigen", "Zeigt die Wiederholung des neuen Passworts bei Bedarf lesbar an.")
        SetHeimdallToolTip(btnToggleNewPasswordRepeat, "Passwortwiederholung anzeigen oder verbergen", "Schaltet die Klartextanzeige der Passwortwiederholung um.")

        SetHeimdallToolTip(rbFastMode, "Schnellmodus", "Argon2id wird einmal für den Vorgang abgeleitet und für die neu geschriebenen Archiveinträge wiederverwendet. Das ist bei großen Archiven deutlich schneller.")
        SetHeimdallToolTip(rbSecureMode, "Maximalmodus", "Argon2id wird für jeden Archiveintrag neu abgeleitet. Dadurch erhält jeder Eintrag eine eigene Schlüsselableitung, benötigt aber mehr Zeit.")

        SetHeimdallToolTip(txtFile, "Archivdatei", "Pfad zum HCA-Archiv, das analysiert, geprüft oder mit einem neuen Passwort geschützt werden soll.")
        SetHeimdallToolTip(btnBrowseArchive, "Archiv auswählen", "Öffnet die Dateiauswahl für ein HCA-Archiv.")
        SetHeimdallToolTip(rbUpdateInPlace, "Direkt aktualisieren", "Aktualisiert das ausgewählte HCA-Archiv direkt. Das Original wird erst ersetzt, nachdem das neue Archiv vollständig erstellt wurde.")
        SetHeimdallToolTip(rbWriteToOutputFolder, "Neue Archivkopie", "Erstellt das neu geschützte HCA-Archiv als separate Datei und lässt das ursprüngliche Archiv unverändert.")
        SetHeimdallToolTip(txtOutputFolder, "Ausgabeordner", "Legt den Ordner fest, in dem die neue Archivkopie gespeichert wird.")
        SetHeimdallToolTip(btnBrowseOutput, "Ausgabeordner auswählen", "Öffnet die Ordnerauswahl für die neue Archivkopie.")
        SetHeimdallToolTip(btnRewrapArchive, "Archiv-Schlüsselwechsel starten", "Ändert den Schutz aller Archiveinträge auf das neue Passwort und übernimmt das Archiv nur, wenn der Vorgang ohne Fehler abgeschlossen wurde.")
    End Sub

    ''' <summary>
    ''' Builds a tooltip with a title and a body text, styled by optional resources. TryFindResource
    ''' returns Nothing for a missing style, so the tooltip still appears unstyled. ShowOnDisabled
    ''' lets users read the tooltip of a disabled control.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Exit Sub

        Dim panel As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim textBlock As New TextBlock() With {
        .Text = text,
        .Margin = New Thickness(0, 6, 0, 0)
    }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        panel.Children.Add(titleBlock)
        panel.Children.Add(textBlock)

        element.ToolTip = New ToolTip() With {.Content = panel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Shows the application version in the footer. It falls back to the executing assembly because
    ''' GetEntryAssembly can return Nothing.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Exit Sub

        Dim assembly = System.Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim version = assembly.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(version)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim parts As New List(Of Integer) From {version.Major, version.Minor}
        If version.Build > 0 OrElse version.Revision > 0 Then parts.Add(Math.Max(0, version.Build))
        If version.Revision > 0 Then parts.Add(version.Revision)

        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Enables or disables the inputs for the busy state, then reapplies the dependent states.
    ''' Those Update calls read _isBusy, so it is set first. The current-password inputs are not
    ''' listed here; UpdatePasswordModeState handles them.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean)
        _isBusy = isBusy

        If txtFile IsNot Nothing Then txtFile.IsEnabled = Not isBusy
        If rbUpdateInPlace IsNot Nothing Then rbUpdateInPlace.IsEnabled = Not isBusy
        If rbWriteToOutputFolder IsNot Nothing Then rbWriteToOutputFolder.IsEnabled = Not isBusy
        If txtNewPassword IsNot Nothing Then txtNewPassword.IsEnabled = Not isBusy
        If txtNewPasswordRepeat IsNot Nothing Then txtNewPasswordRepeat.IsEnabled = Not isBusy
        If txtNewPasswordVisible IsNot Nothing Then txtNewPasswordVisible.IsEnabled = Not isBusy
        If txtNewPasswordRepeatVisible IsNot Nothing Then txtNewPasswordRepeatVisible.IsEnabled = Not isBusy
        If btnToggleNewPassword IsNot Nothing Then btnToggleNewPassword.IsEnabled = Not isBusy
        If btnToggleNewPasswordRepeat IsNot Nothing Then btnToggleNewPasswordRepeat.IsEnabled = Not isBusy
        If btnGenerateNewPassword IsNot Nothing Then btnGenerateNewPassword.IsEnabled = Not isBusy
        If rbFastMode IsNot Nothing Then rbFastMode.IsEnabled = Not isBusy
        If rbSecureMode IsNot Nothing Then rbSecureMode.IsEnabled = Not isBusy
        If btnBrowseArchive IsNot Nothing Then btnBrowseArchive.IsEnabled = Not isBusy
        If btnBrowseOutput IsNot Nothing Then btnBrowseOutput.IsEnabled = Not isBusy
        If btnClearLog IsNot Nothing Then btnClearLog.IsEnabled = Not isBusy

        UpdatePasswordModeState()
        UpdateOutputModeState()
        UpdateArchiveRewrapStartZoneState()
    End Sub

    ''' <summary>
    ''' Writes the same text to the status line and to the progress helper.
    ''' </summary>
    Private Sub SetStatus(text As String)
        If txtStatus IsNot Nothing Then txtStatus.Text = text
        _progressDisplay.SetStatus(text)
    End Sub

    ''' <summary>
    ''' Passes the busy status text already shown, so changing the progress mode keeps the current
    ''' message.
    ''' </summary>
    Private Sub SetProgressIndeterminate(isIndeterminate As Boolean)
        If isIndeterminate Then
            _progressDisplay.SetIndeterminate(txtBusyStatus.Text, Nothing, Nothing)
        Else
            _progressDisplay.SetReset(txtBusyStatus.Text)
        End If
    End Sub

    Private Sub SetProgressCompleted()
        _progressDisplay.SetCompleted(txtBusyStatus.Text)
    End Sub

    ''' <summary>
    ''' Used on failure: returns the progress display to ready and hides the panel.
    ''' SetProgressCompleted, used on success, leaves the panel visible.
    ''' </summary>
    Private Sub SetProgressReset()
        _progressDisplay.SetReset("Bereit")
        HideProgressPanel()
    End Sub

    ''' <summary>
    ''' Applies one progress report on the UI thread. A report may carry an error, log lines and a
    ''' status together. Errors are registered first, so the error button count updates before the
    ''' lines appear. A report without status text stops after the log, and a total of one or less
    ''' shows indeterminate progress instead of a bar.
    ''' </summary>
    Private Sub ApplyProgress(info As WorkProgressInfo)
        If info Is Nothing Then Exit Sub

        If info.OperationError IsNot Nothing Then
            RegisterOperationError(info.OperationError.CurrentIndex, info.OperationError.TotalCount, info.OperationError.SourcePath, info.OperationError.OutputPath, info.OperationError.Message)
        End If

        If info.LogLines IsNot Nothing AndAlso info.LogLines.Count > 0 Then
            WriteLogLines(info.LogLines)
            If info.ScrollLog Then ScrollLogToEnd()
        End If

        If String.IsNullOrWhiteSpace(info.StatusText) Then Exit Sub

        If info.IsIndeterminate OrElse info.Total <= 1 Then
            _progressDisplay.SetIndeterminate(info.StatusText, Nothing, Nothing)
        Else
            _progressDisplay.Update(String.Empty, String.Empty, info.Current, info.Total, info.StatusText)
        End If
    End Sub

    ''' <summary>
    ''' Sends a batch of log lines from a worker as a single report, and sends nothing for an empty
    ''' batch. When progress is Nothing, only the one-millisecond sleep happens.
    ''' </summary>
    Private Sub ReportLogLines(progress As IProgress(Of WorkProgressInfo),
                           lines As List(Of String),
                           Optional scrollLog As Boolean = True)
        If lines Is Nothing OrElse lines.Count = 0 Then Exit Sub

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo() With {
            .LogLines = lines,
            .ScrollLog = scrollLog
        })
        End If

        Thread.Sleep(1)
    End Sub

    ''' <summary>
    ''' Reports an error to the UI, where ApplyProgress adds it to the error list. Without a
    ''' progress object the error is not recorded.
    ''' </summary>
    Private Sub ReportOperationError(progress As IProgress(Of WorkProgressInfo),
                                 currentIndex As Integer,
                                 totalCount As Integer,
                                 sourcePath As String,
                                 outputPath As String,
                                 message As String)
        If progress Is Nothing Then Exit Sub

        progress.Report(New WorkProgressInfo() With {
        .OperationError = New OperationErrorInfo() With {
            .CurrentIndex = currentIndex,
            .TotalCount = totalCount,
            .SourcePath = If(sourcePath, String.Empty),
            .OutputPath = If(outputPath, String.Empty),
            .Message = If(message, String.Empty)
        }
    })
    End Sub

    ''' <summary>
    ''' Formats the header lines for one entry through the shared log helper. addBlankLineBefore
    ''' separates each entry after the first from the one before.
    ''' </summary>
    Private Sub ReportArchiveEntryLog(progress As IProgress(Of WorkProgressInfo),
                                  currentIndex As Integer,
                                  totalCount As Integer,
                                  outputText As String,
                                  sizeText As String,
                                  kdfText As String,
                                  statusText As String,
                                  Optional addBlankLineBefore As Boolean = False)
        ReportLogLines(progress, BuildArchiveEntryLogLines(currentIndex, totalCount, outputText, sizeText, kdfText, statusText, addBlankLineBefore))
    End Sub

    Private Sub ReportArchiveEntryUpdateLog(progress As IProgress(Of WorkProgressInfo),
                                        kdfText As String,
                                        statusText As String)
        ReportLogLines(progress, OperationLogHelper.BuildEntryUpdateLines(kdfText, statusText, True))
    End Sub

    Private Function BuildArchiveEntryLogLines(currentIndex As Integer,
                                           totalCount As Integer,
                                           outputText As String,
                                           sizeText As String,
                                           kdfText As String,
                                           statusText As String,
                                           addBlankLineBefore As Boolean) As List(Of String)
        Return OperationLogHelper.BuildEntryLines(currentIndex, totalCount, outputText, sizeText, kdfText, statusText, addBlankLineBefore)
    End Function

    ''' <summary>
    ''' Names an entry for the log: its relative path, else its file name, else "Archiveintrag" with
    ''' its index. Metadata stays Nothing when the entry was not read with a key.
    ''' </summary>
    Private Function BuildEntryOutputText(entry As ArchiveEntryScanInfo) As String
        If entry Is Nothing Then Return "-"
        If entry.Metadata IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(entry.Metadata.RelativePath) Then Return entry.Metadata.RelativePath
            If Not String.IsNullOrWhiteSpace(entry.Metadata.FileName) Then Return entry.Metadata.FileName
        End If
        Return $"Archiveintrag {entry.Index}"
    End Function

    ''' <summary>
    ''' The content length from the header, formatted; "-" when no header was read.
    ''' </summary>
    Private Function BuildEntrySizeText(entry As ArchiveEntryScanInfo) As String
        If entry Is Nothing OrElse entry.Header Is Nothing Then Return "-"
        Return FormatByteSize(CLng(entry.Header.ContentLength))
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the unit is TB. Example: 1536 bytes become
    ''' 1.5 and then "1.5 KB", with the current culture's decimal separator. 500 stays "500 Byte",
    ''' and a negative count gives "-".
    ''' </summary>
    Private Function FormatByteSize(byteCount As Long) As String
        If byteCount < 0 Then Return "-"

        Dim units As String() = {"Byte", "KB", "MB", "GB", "TB"}
        Dim value As Double = byteCount
        Dim unitIndex As Integer = 0

        Do While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024
            unitIndex += 1
        Loop

        If unitIndex = 0 Then
            Return $"{byteCount} {units(unitIndex)}"
        End If

        Return $"{value:0.##} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Blank values become "-", so each line of an error block shows something.
    ''' </summary>
    Private Function SafeLogText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "-"
        Return value.Trim()
    End Function

    ''' <summary>
    ''' ItemsSource is cleared first because WPF does not allow Items.Clear while an ItemsSource is
    ''' set.
    ''' </summary>
    Private Sub ClearGrid()
        dgEntries.ItemsSource = Nothing
        dgEntries.Items.Clear()
    End Sub

    ''' <summary>
    ''' Projects the entries into string-valued grid rows, using "-" for missing metadata or header,
    ''' and replaces the whole ItemsSource each time.
    ''' </summary>
    Private Sub ShowEntriesInGrid(entries As List(Of ArchiveEntryScanInfo))
        Dim gridItems As New List(Of ArchiveEntryGridItem)()

        If entries IsNot Nothing Then
            For Each entry In entries
                Dim header = entry.Header

                gridItems.Add(New ArchiveEntryGridItem() With {
                .Index = entry.Index,
                .Status = entry.Status,
                .FileName = If(entry.Metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.Metadata.FileName), entry.Metadata.FileName, "-"),
                .RelativePath = If(entry.Metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.Metadata.RelativePath), entry.Metadata.RelativePath, "-"),
                .TypeFlag = If(header IsNot Nothing, header.TypeFlag.ToString(), "-"),
                .ContentLength = If(header IsNot Nothing, header.ContentLength.ToString(), "-"),
                .MetadataLength = If(header IsNot Nothing, header.MetadataLength.ToString(), "-"),
                .Offset = entry.Offset.ToString(),
                .Message = entry.Message
            })
            Next
        End If

        dgEntries.ItemsSource = gridItems
    End Sub

    ''' <summary>
    ''' Single-line logging from the UI thread that scrolls after each line. Used for results and
    ''' fatal errors.
    ''' </summary>
    Private Sub Log(message As String)
        AddLiveLogLine(If(message, String.Empty), True)
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread when called from another thread, copying the lines first with
    ''' ToList. It adds all lines without scrolling after each one, then scrolls once at the end
    ''' unless the error view is shown.
    ''' </summary>
    Private Sub WriteLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Exit Sub

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() WriteLogLines(lines.ToList()))
            Exit Sub
        End If

        For Each line In lines
            AddLiveLogLine(If(line, String.Empty), False)
        Next

        If Not _showErrorsOnly Then
            ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Appends a line to the store and, in the live view, to the ListBox. A blank line directly
    ''' after another blank line is dropped, so repeated separators collapse into one. Both lists
    ''' are trimmed from the front to MaxLogLines, so adding the 501st line removes the first.
    ''' </summary>
    Private Sub AddLiveLogLine(line As String, Optional scrollAfterAdd As Boolean = True)
        Dim safeLine As String = If(line, String.Empty)

        If String.IsNullOrWhiteSpace(safeLine) AndAlso
            _liveLogLines.Count > 0 AndAlso
            String.IsNullOrWhiteSpace(_liveLogLines(_liveLogLines.Count - 1)) Then
            Exit Sub
        End If

        _liveLogLines.Add(safeLine)

        While _liveLogLines.Count > MaxLogLines
            _liveLogLines.RemoveAt(0)
        End While

        If Not _showErrorsOnly AndAlso lstLog IsNot Nothing Then
            lstLog.Items.Add(safeLine)

            While lstLog.Items.Count > MaxLogLines
                lstLog.Items.RemoveAt(0)
            End While

            If scrollAfterAdd Then ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Scrolls now, then again at Loaded and at ApplicationIdle priority, because the last item's
    ''' container may not exist until layout has run; the later passes apply after the layout that
    ''' follows adding items. Skipped in the error view, which stays at its first line.
    ''' </summary>
    Private Sub ScrollLogToEnd()
        If _showErrorsOnly OrElse lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Exit Sub

        ForceLogScrollToEnd()

        lstLog.Dispatcher.BeginInvoke(
            DispatcherPriority.Loaded,
            CType(Sub()
                      ForceLogScrollToEnd()
                  End Sub, System.Action)
        )

        lstLog.Dispatcher.BeginInvoke(
            DispatcherPriority.ApplicationIdle,
            CType(Sub()
                      ForceLogScrollToEnd()
                  End Sub, System.Action)
        )
    End Sub

    ''' <summary>
    ''' Selects the last item and brings it into view in several ways: ScrollIntoView, the item's
    ''' container if it has been generated, and the inner ScrollViewer if one is found.
    ''' </summary>
    Private Sub ForceLogScrollToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Exit Sub

        Dim lastItem = lstLog.Items(lstLog.Items.Count - 1)
        lstLog.SelectedItem = lastItem
        lstLog.UpdateLayout()
        lstLog.ScrollIntoView(lastItem)

        Dim lastContainer = TryCast(lstLog.ItemContainerGenerator.ContainerFromItem(lastItem), FrameworkElement)
        If lastContainer IsNot Nothing Then
            lastContainer.BringIntoView()
        End If

        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(lstLog)
        If scrollViewer IsNot Nothing Then
            scrollViewer.ScrollToBottom()
            scrollViewer.ScrollToEnd()
        End If
    End Sub

#Region "Archiv-Content-Bereich"

    Private Sub BtnToggleArchiveContent_Click(sender As Object, e As RoutedEventArgs)
        ToggleArchiveContentCollapsed()
    End Sub

    ''' <summary>
    ''' Collapses or expands the archive-content row. If the panel is no taller than both rows at
    ''' their minimum plus the spacer (172 px with a 12 px spacer), the new layout is applied
    ''' without animation. Otherwise both rows are pinned to their current pixel heights and a 16 ms
    ''' timer animates them to the targets; ApplyArchiveContentLayoutInstant sets the final star
    ''' layout.
    ''' </summary>
    Private Sub ToggleArchiveContentCollapsed()
        If grdLeftSide Is Nothing OrElse rowArchiveContent Is Nothing OrElse rowLog Is Nothing Then Exit Sub

        Dim newCollapsedState As Boolean = Not _isArchiveContentCollapsed
        Dim availableHeight As Double = grdLeftSide.ActualHeight
        ' Falls back to 12 px, the spacer height that ApplyArchiveContentLayoutInstant sets.
        Dim spacerHeight As Double = If(rowArchiveContentSpacer Is Nothing, 12, Math.Max(0, rowArchiveContentSpacer.ActualHeight))

        If availableHeight <= ArchiveContentCollapsedHeight + spacerHeight + ArchiveContentCollapsedHeight Then
            _isArchiveContentCollapsed = newCollapsedState
            ApplyArchiveContentLayoutInstant()
            UpdateArchiveContentToggleButton()
            Exit Sub
        End If

        StopArchiveContentAnimation()

        _archiveContentStartHeight = Math.Max(0, rowArchiveContent.ActualHeight)
        _logStartHeight = Math.Max(0, rowLog.ActualHeight)

        If newCollapsedState Then
            _archiveContentTargetHeight = ArchiveContentCollapsedHeight
            ' Example: with 600 px available and a 12 px spacer, collapsing gives the content row
            ' 80 px and the log 508 px.
            _logTargetHeight = Math.Max(ArchiveContentCollapsedHeight, availableHeight - spacerHeight - _archiveContentTargetHeight)
        Else
            Dim remainingHeight As Double = Math.Max(0, availableHeight - spacerHeight)
            ' 0.7272... equals 3.2 / (3.2 + 1.2), the star ratio of the expanded layout, so the
            ' animation ends where the star layout puts the split. With 588 px left, the content
            ' row gets about 427.6 px and the log about 160.4 px.
            _archiveContentTargetHeight = Math.Max(ArchiveContentCollapsedHeight, remainingHeight * 0.7272727272727273)
            _logTargetHeight = Math.Max(ArchiveContentCollapsedHeight, remainingHeight - _archiveContentTargetHeight)
        End If

        ' Switching from star to pixel sizes at the current heights keeps the rows from jumping
        ' when the animation starts.
        rowArchiveContent.Height = New GridLength(_archiveContentStartHeight, GridUnitType.Pixel)
        rowLog.Height = New GridLength(_logStartHeight, GridUnitType.Pixel)

        ' The state and the button change at the start, so a click during the animation reverses
        ' from the current heights.
        _isArchiveContentCollapsed = newCollapsedState
        UpdateArchiveContentToggleButton()

        _archiveContentAnimationStart = DateTime.Now
        _archiveContentAnimationTimer = New DispatcherTimer() With {
        .Interval = TimeSpan.FromMilliseconds(16)
    }
        AddHandler _archiveContentAnimationTimer.Tick, AddressOf ArchiveContentAnimation_Tick
        _archiveContentAnimationTimer.Start()
    End Sub

    ''' <summary>
    ''' Ease-out cubic: at progress 0.5 the rows are 1 − 0.5³ = 0.875 of the way, so most of the
    ''' movement happens early. Progress comes from elapsed time rather than tick count, so the
    ''' animation takes about 220 ms however regularly the timer fires.
    ''' </summary>
    Private Sub ArchiveContentAnimation_Tick(sender As Object, e As EventArgs)
        Dim elapsedMilliseconds As Double = (DateTime.Now - _archiveContentAnimationStart).TotalMilliseconds
        Dim progress As Double = Math.Min(1.0, Math.Max(0.0, elapsedMilliseconds / ArchiveContentAnimationMilliseconds))
        Dim eased As Double = 1.0 - Math.Pow(1.0 - progress, 3)

        Dim contentHeight As Double = _archiveContentStartHeight + ((_archiveContentTargetHeight - _archiveContentStartHeight) * eased)
        Dim logHeight As Double = _logStartHeight + ((_logTargetHeight - _logStartHeight) * eased)

        rowArchiveContent.Height = New GridLength(Math.Max(0, contentHeight), GridUnitType.Pixel)
        rowLog.Height = New GridLength(Math.Max(0, logHeight), GridUnitType.Pixel)

        ' At the end, the pixel heights are replaced by the star or fixed layout, so the rows
        ' resize with the window again.
        If progress >= 1.0 Then
            StopArchiveContentAnimation()
            ApplyArchiveContentLayoutInstant()
        End If
    End Sub

    ''' <summary>
    ''' Final layout: collapsed gives the content row 80 px and the log the rest; expanded uses star
    ''' sizes 3.2 and 1.2. The spacer is reset to 12 px in both cases.
    ''' </summary>
    Private Sub ApplyArchiveContentLayoutInstant()
        If rowArchiveContent Is Nothing OrElse rowLog Is Nothing Then Exit Sub

        If _isArchiveContentCollapsed Then
            rowArchiveContent.Height = New GridLength(ArchiveContentCollapsedHeight, GridUnitType.Pixel)
            rowLog.Height = New GridLength(1, GridUnitType.Star)
        Else
            rowArchiveContent.Height = New GridLength(3.2, GridUnitType.Star)
            rowLog.Height = New GridLength(1.2, GridUnitType.Star)
        End If

        If rowArchiveContentSpacer IsNot Nothing Then
            rowArchiveContentSpacer.Height = New GridLength(12, GridUnitType.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handler, stops the timer and drops it. Returns at once when no animation is
    ''' running.
    ''' </summary>
    Private Sub StopArchiveContentAnimation()
        If _archiveContentAnimationTimer Is Nothing Then Exit Sub

        RemoveHandler _archiveContentAnimationTimer.Tick, AddressOf ArchiveContentAnimation_Tick
        _archiveContentAnimationTimer.Stop()
        _archiveContentAnimationTimer = Nothing
    End Sub

    ''' <summary>
    ''' The arrow and the tooltip describe what the next click will do.
    ''' </summary>
    Private Sub UpdateArchiveContentToggleButton()
        If btnToggleArchiveContent Is Nothing Then Exit Sub

        If _isArchiveContentCollapsed Then
            btnToggleArchiveContent.Content = "▼"
            SetHeimdallToolTip(btnToggleArchiveContent, "Archivinhalt anzeigen", "Blendet die Liste der erkannten Archiveinträge wieder ein.")
        Else
            btnToggleArchiveContent.Content = "▲"
            SetHeimdallToolTip(btnToggleArchiveContent, "Archivinhalt einklappen", "Klappt die Liste der Archiveinträge ein und vergrößert den Protokollbereich.")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' One envelope in the archive: its order number, its byte offset and length in the file, its
    ''' header, its decrypted metadata if read, and status texts. The rewrap worker rewrites Offset
    ''' and EnvelopeLength to the positions in the new file.
    ''' </summary>
    Private Class ArchiveEntryScanInfo
        Public Property Index As Integer
        Public Property Offset As Long
        Public Property EnvelopeLength As Long
        Public Property Header As HeimdallCrypto.HeaderInfo
        Public Property Metadata As HeimdallCrypto.EntryMetadata
        Public Property Status As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Flat row for the data grid with every value as a string, so missing values can show as "-".
    ''' </summary>
    Private Class ArchiveEntryGridItem
        Public Property Index As Integer
        Public Property Status As String
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property TypeFlag As String
        Public Property ContentLength As String
        Public Property MetadataLength As String
        Public Property Offset As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Scan output. Log text from the scan goes out through progress reports.
    ''' </summary>
    Private Class ScanResult
        Public Property Entries As List(Of ArchiveEntryScanInfo)
        Public Property LogLines As List(Of String)
    End Class

    ''' <summary>
    ''' Worker output. TargetArchivePath is set only after a successful rewrap, and an ErrorCount
    ''' above zero tells the caller the archive was not replaced.
    ''' </summary>
    Private Class WorkerResult
        Public Property Entries As List(Of ArchiveEntryScanInfo)
        Public Property LogLines As List(Of String)
        Public Property TargetArchivePath As String
        Public Property SuccessCount As Integer
        Public Property ErrorCount As Integer
    End Class

    ''' <summary>
    ''' One report from a worker to the UI thread. Any mix of status, counts, log lines and an error
    ''' may be set, and ApplyProgress handles each part that is present.
    ''' </summary>
    Private Class WorkProgressInfo
        Public Property StatusText As String
        Public Property Current As Integer
        Public Property Total As Integer
        Public Property IsIndeterminate As Boolean
        Public Property LogLines As List(Of String)
        Public Property ScrollLog As Boolean
        Public Property OperationError As OperationErrorInfo
    End Class

    ''' <summary>
    ''' An error with its entry position. CurrentIndex 0 marks a general error, and TotalCount 0 an
    ''' unknown total.
    ''' </summary>
    Private NotInheritable Class OperationErrorInfo
        Public Property CurrentIndex As Integer
        Public Property TotalCount As Integer
        Public Property SourcePath As String
        Public Property OutputPath As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' The key for one entry, plus log text saying whether it was newly derived, reused or not
    ''' needed.
    ''' </summary>
    Private Class KeyBuildResult
        Public Property Key As Byte()
        Public Property KdfStatus As String
    End Class

    ''' <summary>
    ''' Key material for reading the current archive. LoginKey serves entries that use the profile
    ''' key, and PasswordBytes serves password entries. Zeroed with SecureZeroKeyContext.
    ''' </summary>
    Private Class CurrentKeyContext
        Public Property UseLoginKey As Boolean
        Public Property ManualPassword As String
        Public Property PasswordBytes As Byte()
        Public Property LoginKey As Byte()
    End Class

    ''' <summary>
    ''' Key material for writing. Fast mode fills Key and KdfInfo once; secure mode fills only
    ''' ManualPassword, and the per-entry contexts carry their own Key and KdfInfo.
    ''' </summary>
    Private Class NewKeyContext
        Public Property Key As Byte()
        Public Property KdfInfo As HeimdallCrypto.KdfHeaderInfo
        Public Property ManualPassword As String
        Public Property UseFastMode As Boolean
    End Class

    ''' <summary>
    ''' A derived old key stored with the KDF parameters and salt that produced it, so
    ''' CachedOldKeyMatchesHeader can find it for later entries with the same parameters.
    ''' </summary>
    Private Class CachedOldKey
        Public Property KeyMode As HeimdallCrypto.KeySourceMode
        Public Property Key As Byte()
        Public Property KdfSalt As Byte()
        Public Property KdfMemoryKiB As Integer
        Public Property KdfIterations As Integer
        Public Property KdfParallelism As Integer
    End Class

End Class
