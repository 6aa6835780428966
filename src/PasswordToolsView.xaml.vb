Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Konscious.Security.Cryptography

''' <summary>
''' Hosts a WPF password generator with three modes: random characters, a reproducible password
''' derived from a text passage (ChaosPhrase), and a passphrase drawn from a validated 8192-word
''' list. Option handlers feed UpdateGenerateReadiness, which enables Generate; btnGenerate_Click
''' then picks the mode, builds the result and shows it with a strength estimate. Random and
''' passphrase modes draw indices from the system RNG or, when mouse entropy is on, from a
''' DeterministicByteStream keyed by an HMAC of fresh random salt and 128 collected mouse events.
''' ChaosPhrase stretches the passage with Argon2id on a worker task and turns the seed into
''' characters through the same stream type. The shared flags _isGenerating and
''' _discardPendingGeneration let an embedding slider read, copy or wipe the result without
''' interfering with a running generation.
''' </summary>
Public Class PasswordToolsView
    ''' <summary>
    ''' Expected SHA-256 of the wordlist file, handed to the validator; passphrase mode stays
    ''' disabled unless validation against this value succeeds.
    ''' </summary>
    Private Const ExpectedPassphraseWordlistSha256 As String = "3122360D7176D78D57252E3FBCB1152932436093D2CD99BF70BE33FA38FA2E49"

    ''' <summary>
    ''' Holds the loaded words; stays empty unless validation passes.
    ''' </summary>
    Private _passphraseWords As String() = Array.Empty(Of String)()
    ''' <summary>
    ''' True only when the list validated and holds exactly 8192 words; UpdateGenerateReadiness and
    ''' GeneratePassphrase both check the count again.
    ''' </summary>
    Private _isPassphraseWordlistAvailable As Boolean
    ''' <summary>
    ''' Validator summary or exception text from the last load attempt, appended to the error
    ''' dialog.
    ''' </summary>
    Private _passphraseWordlistError As String = String.Empty

    ''' <summary>
    ''' Version tag mixed into both the Argon2id input and the stream context, so changing it
    ''' changes every ChaosPhrase result for the same passage.
    ''' </summary>
    Private Const ChaosPhraseVersion As String = "Heimdall.ChaosPhrase.v2"
    ''' <summary>
    ''' Argon2id memory cost in KiB: 256 × 1024 KiB is 256 MiB per derivation, which is why this
    ''' path runs on a worker task.
    ''' </summary>
    Private Const ChaosPhraseMemoryKiB As Integer = 256 * 1024
    Private Const ChaosPhraseIterations As Integer = 4
    Private Const ChaosPhraseParallelism As Integer = 2
    ''' <summary>
    ''' Argon2id output size in bytes; it also caps the ChaosPhrase output length at 64.
    ''' </summary>
    Private Const ChaosPhraseSeedLength As Integer = 64
    ''' <summary>
    ''' Fixed salt, the SHA-256 of a constant string, so equal passages always give equal seeds; it
    ''' is shared by all instances and is therefore cloned before each use.
    ''' </summary>
    Private ReadOnly Shared ChaosPhraseSalt As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes("Heimdall.ChaosPhrase.v2.Argon2id"))

    Private Const UpperChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
    Private Const LowerChars As String = "abcdefghijkmnopqrstuvwxyz"
    Private Const DigitChars As String = "23456789"
    Private Const SymbolChars As String = "!#$%&*+-=?@_"
    Private Const AllPasswordChars As String = UpperChars & LowerChars & DigitChars & SymbolChars

    ''' <summary>
    ''' True from the start of btnGenerate_Click until its Finally block; most public members and
    ''' handlers return early while it is set.
    ''' </summary>
    Private _isGenerating As Boolean
    Private _isSliderMode As Boolean
    ''' <summary>
    ''' Set by DiscardPendingGeneration; a generation that is finishing then drops its result and
    ''' wipes the inputs. Only PrepareForSliderReuse clears it, and only while idle.
    ''' </summary>
    Private _discardPendingGeneration As Boolean
    ''' <summary>
    ''' Help button that was clicked last; it gets focus back when the help slider closes.
    ''' </summary>
    Private _lastHelpButton As Button

    Private Const MouseEntropyVersion As String = "Heimdall.MouseEntropy.v1"
    ''' <summary>
    ''' Number of accepted mouse events required before a mouse-augmented generation is allowed.
    ''' </summary>
    Private Const RequiredMouseEntropyEvents As Integer = 128
    ''' <summary>
    ''' A move counts only if it lies at least 5 pixels (compared as squared distance of at least
    ''' 25) and at least 25 ms away from the previously accepted point.
    ''' </summary>
    Private Const MinimumMouseMovementPixels As Double = 5.0R
    Private Const MinimumMouseEntropyEventIntervalMilliseconds As Double = 25.0R
    ''' <summary>
    ''' Converts 25 ms into Stopwatch ticks, rounding up; at a frequency of 10,000,000 ticks per
    ''' second this gives 250,000 ticks.
    ''' </summary>
    Private Shared ReadOnly MinimumMouseEntropyEventIntervalTicks As Long = CLng(Math.Ceiling(Stopwatch.Frequency * MinimumMouseEntropyEventIntervalMilliseconds / 1000.0R))

    ''' <summary>
    ''' Raw mouse samples; each accepted event writes 64 bytes (seven 8-byte values and two 4-byte
    ''' integers), so 128 events exactly fill the initial 8192-byte capacity.
    ''' </summary>
    Private ReadOnly _mouseEntropyBuffer As New MemoryStream(8192)
    Private _mouseEntropyEventCount As Integer
    ''' <summary>
    ''' False until a first move sets the baseline point and timestamp that later events are
    ''' measured against.
    ''' </summary>
    Private _hasLastMouseEntropyPoint As Boolean
    Private _lastMouseEntropyPoint As Point
    Private _lastMouseEntropyTimestamp As Long

    ''' <summary>
    ''' Raised whenever the output is cleared or filled and again at the end of every generation, so
    ''' a host can re-read HasGeneratedPassword.
    ''' </summary>
    Public Event GeneratedPasswordAvailabilityChanged As EventHandler

    Public ReadOnly Property IsGenerating As Boolean
        Get
            Return _isGenerating
        End Get
    End Property

    ''' <summary>
    ''' The enabled state of the copy button is what marks a finished result, even in slider mode
    ''' where the button is hidden; during generation this is always False.
    ''' </summary>
    Public ReadOnly Property HasGeneratedPassword As Boolean
        Get
            Return Not _isGenerating AndAlso
                   txtOutput IsNot Nothing AndAlso
                   Not String.IsNullOrEmpty(txtOutput.Text) AndAlso
                   btnCopy IsNot Nothing AndAlso
                   btnCopy.IsEnabled
        End Get
    End Property

    ' Activates the embedded slider mode: the footer and the copy button are hidden.
    Public Sub ConfigureForSlider()
        _isSliderMode = True
        bdPasswordToolsFooter.Visibility = Visibility.Collapsed
        btnCopy.Visibility = Visibility.Collapsed
        ' Starts slider mode with an empty output and a disabled copy button.
        ClearGeneratedPassword()
    End Sub

    ''' <summary>
    ''' Returns a result only when one is finished; on failure the ByRef argument holds an empty
    ''' string, not its previous value.
    ''' </summary>
    Public Function TryGetGeneratedPassword(ByRef password As String) As Boolean
        password = String.Empty
        If Not HasGeneratedPassword Then
            Return False
        End If

        password = txtOutput.Text
        Return True
    End Function

    Public Function TryCopyGeneratedPassword() As Boolean
        Dim password As String = String.Empty
        If Not TryGetGeneratedPassword(password) Then
            SetStatus("Bitte zuerst ein Passwort generieren.")
            Return False
        End If

        Try
            ' Clipboard failures, such as another process holding the clipboard, surface as a
            ' message box and a False return.
            Clipboard.SetText(password)
            SetStatus("In die Zwischenablage kopiert.")
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Heimdall", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wipes the passage, the mouse samples and the output. It does nothing during generation,
    ''' which is why btnGenerate_Click clears _isGenerating before calling it from its Finally
    ''' block.
    ''' </summary>
    Public Sub ClearSensitiveContent()
        If _isGenerating Then
            Return
        End If

        txtChaosInput.Clear()
        If chkMouseEntropy.IsChecked Then
            ' Unchecking raises MouseEntropyOptionChanged, which also resets the samples; the
            ' explicit reset below runs whether or not the box was checked.
            chkMouseEntropy.IsChecked = False
        End If
        ResetMouseEntropyCollection()
        UpdateMouseEntropyUi()
        ClearGeneratedPassword()
    End Sub

    ''' <summary>
    ''' When idle, the wipe happens at once; otherwise the flag makes the running generation wipe
    ''' everything when it completes.
    ''' </summary>
    Public Sub DiscardPendingGeneration()
        _discardPendingGeneration = True
        If Not _isGenerating Then
            ClearSensitiveContent()
        End If
    End Sub

    ''' <summary>
    ''' Re-arms the view after a discard; ignored while generating, so a pending discard still takes
    ''' effect.
    ''' </summary>
    Public Sub PrepareForSliderReuse()
        If Not _isGenerating Then
            _discardPendingGeneration = False
        End If
    End Sub

    ''' <summary>
    ''' Empties the output and resets the strength meter, which also disables copy, then notifies
    ''' listeners that no result is available.
    ''' </summary>
    Private Sub ClearGeneratedPassword()
        If txtOutput IsNot Nothing Then
            txtOutput.Clear()
        End If

        ResetStrengthDisplay()
        RaiseEvent GeneratedPasswordAvailabilityChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' In slider mode any option change drops the shown result, so the host cannot pick up a
    ''' password that no longer matches the options; standalone mode keeps it. Ignored during
    ''' generation because the click handler manages the output itself.
    ''' </summary>
    Private Sub SliderOptionsChanged()
        If Not _isSliderMode OrElse _isGenerating Then
            Return
        End If

        ClearGeneratedPassword()
    End Sub

    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        ' TryCast leaves Nothing when the sender is not a Button, and the closed handler then
        ' skips refocusing.
        _lastHelpButton = TryCast(sender, Button)
        PasswordToolsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub RandomHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordTools/Zufallsgenerator.json")
    End Sub

    Private Sub ChaosHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordTools/ChaosPhrase.json")
    End Sub

    Private Sub PassphraseHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordTools/Passphrase.json")
    End Sub

    Private Sub MouseEntropyHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordTools/Mausentropie.json")
    End Sub

    Private Sub StrengthHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordTools/Sicherheitsbewertung.json")
    End Sub

    Private Sub PasswordToolsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Handlers are attached after InitializeComponent so that the named controls exist. The
    ''' wordlist is loaded before ConfigureToolTips and before the status text, because both depend
    ''' on _isPassphraseWordlistAvailable.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        AddHandler rbRandom.Checked, AddressOf GeneratorModeChanged
        AddHandler rbChaos.Checked, AddressOf GeneratorModeChanged
        AddHandler rbPassphrase.Checked, AddressOf GeneratorModeChanged

        AddHandler sldLength.ValueChanged, AddressOf sldLength_ValueChanged
        AddHandler txtChaosInput.TextChanged, AddressOf GeneratorInputChanged
        AddHandler cmbChaosLength.SelectionChanged, AddressOf GeneratorInputChanged
        AddHandler cmbWordCount.SelectionChanged, AddressOf GeneratorInputChanged
        AddHandler cmbSeparator.SelectionChanged, AddressOf GeneratorInputChanged
        AddHandler chkPassphraseNumber.Checked, AddressOf GeneratorInputChanged
        AddHandler chkPassphraseNumber.Unchecked, AddressOf GeneratorInputChanged

        AddHandler chkUpper.Checked, AddressOf GeneratorInputChanged
        AddHandler chkUpper.Unchecked, AddressOf GeneratorInputChanged
        AddHandler chkLower.Checked, AddressOf GeneratorInputChanged
        AddHandler chkLower.Unchecked, AddressOf GeneratorInputChanged
        AddHandler chkNumbers.Checked, AddressOf GeneratorInputChanged
        AddHandler chkNumbers.Unchecked, AddressOf GeneratorInputChanged
        AddHandler chkSymbols.Checked, AddressOf GeneratorInputChanged
        AddHandler chkSymbols.Unchecked, AddressOf GeneratorInputChanged

        AddHandler chkMouseEntropy.Checked, AddressOf MouseEntropyOptionChanged
        AddHandler chkMouseEntropy.Unchecked, AddressOf MouseEntropyOptionChanged
        AddHandler btnResetMouseEntropy.Click, AddressOf btnResetMouseEntropy_Click
        AddHandler PreviewMouseMove, AddressOf PasswordToolsView_PreviewMouseMove

        AddHandler btnGenerate.Click, AddressOf btnGenerate_Click
        AddHandler btnCopy.Click, AddressOf btnCopy_Click

        LoadPassphraseWordlist()

        ConfigureToolTips()
        UpdateFooterVersion()
        UpdateLengthText()
        UpdateGeneratorPanels()
        UpdateMouseEntropyUi()
        ResetStrengthDisplay()

        If _isPassphraseWordlistAvailable Then
            SetStatus("Bereit.")
        Else
            SetStatus("Passphrase nicht verfügbar: Wortliste fehlt oder ist ungültig.")
        End If
    End Sub

    ''' <summary>
    ''' Starts by marking the list unavailable, so every failure path, including an exception from
    ''' the validator, leaves passphrase mode disabled and the error dialog shown.
    ''' </summary>
    Private Sub LoadPassphraseWordlist()
        _passphraseWords = Array.Empty(Of String)()
        _isPassphraseWordlistAvailable = False
        _passphraseWordlistError = String.Empty

        Try
            Dim validationResult = HeimdallPassphraseWordlistValidator.ValidateReleaseFile(
                HeimdallPassphraseWordlistValidator.GetDefaultWordlistPath(),
                ExpectedPassphraseWordlistSha256,
                Nothing)

            If validationResult.IsValid Then
                _passphraseWords = validationResult.Words.ToArray()
                ' A valid result alone is not enough: exactly 8192 words (13 bits each) are
                ' required.
                _isPassphraseWordlistAvailable = _passphraseWords.Length = 8192
            Else
                _passphraseWordlistError = validationResult.BuildSummary()
            End If

        Catch ex As Exception
            _passphraseWordlistError = ex.Message
        End Try

        ' Disabling both the radio button and its panel keeps the user from selecting or editing
        ' passphrase options without a usable list.
        If rbPassphrase IsNot Nothing Then
            rbPassphrase.IsEnabled = _isPassphraseWordlistAvailable
        End If

        If pnlPassphrase IsNot Nothing Then
            pnlPassphrase.IsEnabled = _isPassphraseWordlistAvailable
        End If

        If Not _isPassphraseWordlistAvailable Then
            Dim message = "Die Passphrase-Wortliste fehlt oder ist ungültig." & Environment.NewLine &
                          "Die Passphrase-Erzeugung wurde aus Sicherheitsgründen deaktiviert."

            If Not String.IsNullOrWhiteSpace(_passphraseWordlistError) Then
                message &= Environment.NewLine & Environment.NewLine & _passphraseWordlistError
            End If

            MessageBox.Show(message, "Heimdall", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub GeneratorModeChanged(sender As Object, e As RoutedEventArgs)
        SliderOptionsChanged()
        UpdateGeneratorPanels()
    End Sub

    Private Sub UpdateGeneratorPanels()
        ' Returns quietly until all four panels exist.
        If pnlRandom Is Nothing OrElse pnlChaos Is Nothing OrElse pnlPassphrase Is Nothing OrElse pnlMouseEntropy Is Nothing Then Return

        Dim isRandom As Boolean = rbRandom.IsChecked.Value
        Dim isChaos As Boolean = rbChaos.IsChecked.Value
        Dim isPassphrase As Boolean = rbPassphrase.IsChecked.Value

        pnlRandom.Visibility = If(isRandom, Visibility.Visible, Visibility.Collapsed)
        pnlChaos.Visibility = If(isChaos, Visibility.Visible, Visibility.Collapsed)
        pnlPassphrase.Visibility = If(isPassphrase, Visibility.Visible, Visibility.Collapsed)
        ' Mouse entropy applies only to random and passphrase modes. ChaosPhrase must be
        ' deterministic, so the option is unchecked there, which also discards the collected
        ' samples through MouseEntropyOptionChanged.
        pnlMouseEntropy.Visibility = If(isRandom OrElse isPassphrase, Visibility.Visible, Visibility.Collapsed)

        If isChaos AndAlso chkMouseEntropy.IsChecked Then
            chkMouseEntropy.IsChecked = False
        End If

        UpdateMouseEntropyUi()
        UpdateGenerateReadiness()
        ' Any mode switch resets the status line, replacing older messages such as a finished or
        ' failed generation.
        SetStatus("Bereit.")
    End Sub

    Private Sub GeneratorInputChanged(sender As Object, e As RoutedEventArgs)
        SliderOptionsChanged()
        UpdateGenerateReadiness()
    End Sub

    Private Sub MouseEntropyOptionChanged(sender As Object, e As RoutedEventArgs)
        SliderOptionsChanged()
        ' Turning the option off always deletes the collected samples, so turning it on again
        ' starts from zero.
        If chkMouseEntropy.IsChecked Then
            SetStatus("Mausentropie aktiviert. Bewege die Maus frei innerhalb des Passwortwerkzeugs.")
        Else
            ResetMouseEntropyCollection()
            SetStatus("Zusätzliche Mausentropie deaktiviert und die gesammelten Bewegungsdaten wurden gelöscht.")
        End If

        UpdateMouseEntropyUi()
    End Sub

    Private Sub btnResetMouseEntropy_Click(sender As Object, e As RoutedEventArgs)
        SliderOptionsChanged()
        ResetMouseEntropyCollection()
        If chkMouseEntropy.IsChecked Then
            SetStatus("Mausentropie zurückgesetzt. Bewege die Maus erneut frei und unregelmäßig.")
        Else
            SetStatus("Mausentropie zurückgesetzt.")
        End If
        UpdateMouseEntropyUi()
    End Sub

    ''' <summary>
    ''' Listens on the whole view so that movement anywhere in it counts. Input is ignored while
    ''' generating, when the option is off, when its panel is hidden (ChaosPhrase) or once 128
    ''' events have been collected.
    ''' </summary>
    Private Sub PasswordToolsView_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If _isGenerating OrElse chkMouseEntropy Is Nothing OrElse Not chkMouseEntropy.IsChecked OrElse
           pnlMouseEntropy Is Nothing OrElse pnlMouseEntropy.Visibility <> Visibility.Visible OrElse
           IsMouseEntropyCollectionComplete() Then
            Return
        End If

        Dim currentPoint = e.GetPosition(Me)
        Dim currentTimestamp = Stopwatch.GetTimestamp()

        ' The first move only sets the baseline; nothing is recorded for it.
        If Not _hasLastMouseEntropyPoint Then
            _lastMouseEntropyPoint = currentPoint
            _lastMouseEntropyTimestamp = currentTimestamp
            _hasLastMouseEntropyPoint = True
            UpdateMouseEntropyUi()
            Return
        End If

        Dim elapsedTicks = currentTimestamp - _lastMouseEntropyTimestamp
        ' Events that arrive too soon are dropped without moving the baseline.
        If elapsedTicks < MinimumMouseEntropyEventIntervalTicks Then
            Return
        End If

        Dim deltaX = currentPoint.X - _lastMouseEntropyPoint.X
        Dim deltaY = currentPoint.Y - _lastMouseEntropyPoint.Y
        ' Moves under 5 px are also dropped without moving the baseline, so small steps add up:
        ' two 3-pixel steps in the same direction give 6 px from the last accepted point and count
        ' on the second step. The timestamp must also be strictly later.
        If deltaX * deltaX + deltaY * deltaY < (MinimumMouseMovementPixels * MinimumMouseMovementPixels) OrElse
           currentTimestamp <= _lastMouseEntropyTimestamp Then
            Return
        End If

        ' Button bit mask: left 1, right 2, middle 4; left plus middle gives 5.
        Dim buttonState As Integer = 0
        If e.LeftButton = MouseButtonState.Pressed Then buttonState = buttonState Or 1
        If e.RightButton = MouseButtonState.Pressed Then buttonState = buttonState Or 2
        If e.MiddleButton = MouseButtonState.Pressed Then buttonState = buttonState Or 4

        ' Each record includes the running event index, so two otherwise identical samples still
        ' write different bytes.
        If _mouseEntropyEventCount < RequiredMouseEntropyEvents Then
            AppendMouseEntropy(BitConverter.GetBytes(currentPoint.X))
            AppendMouseEntropy(BitConverter.GetBytes(currentPoint.Y))
            AppendMouseEntropy(BitConverter.GetBytes(deltaX))
            AppendMouseEntropy(BitConverter.GetBytes(deltaY))
            AppendMouseEntropy(BitConverter.GetBytes(currentTimestamp))
            AppendMouseEntropy(BitConverter.GetBytes(elapsedTicks))
            AppendMouseEntropy(BitConverter.GetBytes(Environment.TickCount64))
            AppendMouseEntropy(BitConverter.GetBytes(_mouseEntropyEventCount))
            AppendMouseEntropy(BitConverter.GetBytes(buttonState))
            _mouseEntropyEventCount += 1
        End If

        ' The baseline moves only for accepted events.
        _lastMouseEntropyPoint = currentPoint
        _lastMouseEntropyTimestamp = currentTimestamp
        UpdateMouseEntropyUi()
    End Sub

    ''' <summary>
    ''' BitConverter returns a temporary array; it is zeroed after copying, so only the stream keeps
    ''' the sample bytes.
    ''' </summary>
    Private Sub AppendMouseEntropy(valueBytes As Byte())
        Try
            _mouseEntropyBuffer.Write(valueBytes, 0, valueBytes.Length)
        Finally
            CryptographicOperations.ZeroMemory(valueBytes)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes counter, progress bar and hint, then re-evaluates Generate, so the accepted event
    ''' that reaches 128 enables the button right away.
    ''' </summary>
    Private Sub UpdateMouseEntropyUi()
        If chkMouseEntropy Is Nothing OrElse bdMouseEntropyStatus Is Nothing OrElse txtMouseEntropyCount Is Nothing OrElse
           txtMouseEntropyHint Is Nothing OrElse prgMouseEntropy Is Nothing OrElse btnResetMouseEntropy Is Nothing Then
            Return
        End If

        Dim isEnabled As Boolean = chkMouseEntropy.IsChecked = True
        Dim isReady As Boolean = IsMouseEntropyCollectionComplete()

        bdMouseEntropyStatus.Visibility = If(isEnabled, Visibility.Visible, Visibility.Collapsed)
        txtMouseEntropyCount.Text = $"{_mouseEntropyEventCount} von {RequiredMouseEntropyEvents} Ereignissen"
        prgMouseEntropy.Maximum = RequiredMouseEntropyEvents
        prgMouseEntropy.Value = Math.Min(_mouseEntropyEventCount, RequiredMouseEntropyEvents)
        ' Reset becomes available as soon as a baseline point exists, even before any event has
        ' been counted.
        btnResetMouseEntropy.IsEnabled = _mouseEntropyEventCount > 0 OrElse _mouseEntropyBuffer.Length > 0 OrElse _hasLastMouseEntropyPoint

        If isReady Then
            txtMouseEntropyHint.Text = "Zusätzliche Bewegungsdaten sind bereit. Sie bleiben für weitere Generierungen aktiv, bis du sie zurücksetzt oder die Option deaktivierst."
        ElseIf _mouseEntropyEventCount = 0 Then
            txtMouseEntropyHint.Text = "Bewege die Maus frei und unregelmäßig innerhalb des Passwortwerkzeugs. Benötigt werden 128 geeignete Ereignisse."
        Else
            Dim remaining = Math.Max(0, RequiredMouseEntropyEvents - _mouseEntropyEventCount)
            txtMouseEntropyHint.Text = $"Noch {remaining} geeignete Bewegungsereignisse sammeln."
        End If

        UpdateGenerateReadiness()
    End Sub

    Private Function IsMouseEntropyCollectionComplete() As Boolean
        Return _mouseEntropyEventCount >= RequiredMouseEntropyEvents
    End Function

    ''' <summary>
    ''' Zeroes the written bytes in the stream's underlying array before truncating, because
    ''' SetLength(0) only changes the length and leaves the old bytes in the array that later writes
    ''' reuse. TryGetBuffer succeeds for a stream created with a capacity constructor.
    ''' </summary>
    Private Sub ResetMouseEntropyCollection()
        Dim segment As ArraySegment(Of Byte)
        If _mouseEntropyBuffer.TryGetBuffer(segment) AndAlso segment.Array IsNot Nothing AndAlso _mouseEntropyBuffer.Length > 0 Then
            Array.Clear(segment.Array, segment.Offset, CInt(_mouseEntropyBuffer.Length))
        End If

        _mouseEntropyBuffer.SetLength(0)
        _mouseEntropyBuffer.Position = 0
        _mouseEntropyEventCount = 0
        _hasLastMouseEntropyPoint = False
        _lastMouseEntropyPoint = New Point(0, 0)
        _lastMouseEntropyTimestamp = 0
    End Sub

    ''' <summary>
    ''' True only when the checkbox is checked and either random or passphrase mode is selected; a
    ''' missing checkbox counts as unchecked.
    ''' </summary>
    Private Function IsMouseEntropyRequiredForCurrentMode() As Boolean
        Dim isMouseEntropyEnabled As Boolean? = If(chkMouseEntropy Is Nothing, New Boolean?(False), chkMouseEntropy.IsChecked = True)
        Return (isMouseEntropyEnabled AndAlso
                (rbRandom.IsChecked = True OrElse rbPassphrase.IsChecked = True)).Value
    End Function

    ''' <summary>
    ''' Mode rule first (at least one character set, a non-blank passage, or a validated 8192-word
    ''' list); then, if mouse entropy applies, at least 128 events. The status text always describes
    ''' the first unmet condition.
    ''' </summary>
    Private Sub UpdateGenerateReadiness()
        If btnGenerate Is Nothing OrElse txtStartZoneStatus Is Nothing Then Return

        If _isGenerating Then
            btnGenerate.IsEnabled = False
            txtStartZoneStatus.Text = "Sichere Ableitung läuft."
            Return
        End If

        Dim canGenerate As Boolean
        Dim statusText As String

        If rbRandom.IsChecked.HasValue AndAlso rbRandom.IsChecked.Value Then
            canGenerate = chkUpper.IsChecked.HasValue AndAlso chkUpper.IsChecked.Value OrElse
                      chkLower.IsChecked.HasValue AndAlso chkLower.IsChecked.Value OrElse
                      chkNumbers.IsChecked.HasValue AndAlso chkNumbers.IsChecked.Value OrElse
                      chkSymbols.IsChecked.HasValue AndAlso chkSymbols.IsChecked.Value
            statusText = If(canGenerate, "Zeichensätze ausgewählt.", "Mindestens einen Zeichensatz auswählen.")
        ElseIf rbChaos.IsChecked.HasValue AndAlso rbChaos.IsChecked.Value Then
            ' A whitespace-only passage is refused here and again in GenerateChaosPhrasePassword,
            ' although a non-blank passage is used untrimmed.
            canGenerate = Not String.IsNullOrWhiteSpace(txtChaosInput.Text)
            statusText = If(canGenerate, "Textpassage ist bereit.", "Textpassage eingeben.")
        ElseIf rbPassphrase.IsChecked.HasValue AndAlso rbPassphrase.IsChecked.Value Then
            canGenerate = _isPassphraseWordlistAvailable AndAlso _passphraseWords.Length = 8192
            statusText = If(canGenerate, "Passphrase kann erzeugt werden.", "Passphrase-Wortliste fehlt oder ist ungültig.")
        Else
            canGenerate = False
            statusText = "Erstellungsart auswählen."
        End If

        If canGenerate AndAlso IsMouseEntropyRequiredForCurrentMode() Then
            If Not IsMouseEntropyCollectionComplete() Then
                canGenerate = False
                Dim remaining = Math.Max(0, RequiredMouseEntropyEvents - _mouseEntropyEventCount)
                statusText = $"Noch {remaining} geeignete Mausereignisse sammeln."
            Else
                statusText = "Systemzufall und Mausentropie sind bereit."
            End If
        End If

        btnGenerate.IsEnabled = canGenerate
        txtStartZoneStatus.Text = statusText
    End Sub

    Private Sub sldLength_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        UpdateLengthText()
        SliderOptionsChanged()
    End Sub

    Private Sub UpdateLengthText()
        If txtLength Is Nothing OrElse sldLength Is Nothing Then Return

        txtLength.Text = $"{CInt(sldLength.Value)} Zeichen"
    End Sub

    ''' <summary>
    ''' Length is at least 8 whatever the slider says. Every character comes from the union of the
    ''' checked sets, and the whole string is drawn again until each checked set appears. With all
    ''' four sets and 8 characters, the digits alone are missing in about (61/69)^8 ≈ 37% of draws,
    ''' so retries are common at short lengths and consume more of the stream.
    ''' </summary>
    Private Function GenerateRandomPassword(entropyStream As DeterministicByteStream) As String
        Dim length As Integer = Math.Max(8, CInt(sldLength.Value))
        Dim sets As New List(Of String)

        If chkUpper.IsChecked Then sets.Add(UpperChars)
        If chkLower.IsChecked Then sets.Add(LowerChars)
        If chkNumbers.IsChecked Then sets.Add(DigitChars)
        If chkSymbols.IsChecked Then sets.Add(SymbolChars)

        If sets.Count = 0 Then
            Throw New InvalidOperationException("Bitte mindestens einen Zeichensatz auswählen.")
        End If

        If length < sets.Count Then
            Throw New InvalidOperationException("Die Passwortlänge ist für die ausgewählten Zeichensätze zu kurz.")
        End If

        Dim allChars As String = String.Concat(sets)
        Dim password As String

        Do
            password = BuildRandomString(allChars, length, entropyStream)
        Loop Until sets.All(Function(setText) password.Any(Function(c) setText.IndexOf(c) >= 0))

        Return password
    End Function

    ''' <summary>
    ''' Same passage and same length always give the same password, because salt and cost parameters
    ''' are fixed. NFKC normalization makes compatibility variants of characters, such as full-width
    ''' letters, give the same result; the passage is not trimmed.
    ''' </summary>
    Private Function GenerateChaosPhrasePassword(input As String, outputLength As Integer) As String
        If String.IsNullOrWhiteSpace(input) Then
            Throw New InvalidOperationException("Bitte zuerst eine Textpassage eingeben.")
        End If
        ' Accepts 16 to 64; the upper bound is the seed length in bytes.
        If outputLength < 16 OrElse outputLength > ChaosPhraseSeedLength Then
            Throw New InvalidOperationException("ChaosPhrase v2 unterstützt Ausgabelängen von 16 bis 64 Zeichen.")
        End If

        ' Der Text wird nicht getrimmt. Leerzeichen und bewusste Zwischenräume
        ' gehören zur privaten Passage und bleiben deshalb ausdrücklich erhalten.
        Dim normalizedInput As String = input.Normalize(NormalizationForm.FormKC)
        ' Version, length and passage are joined by line feeds, so choosing 24 or 32 characters
        ' gives unrelated seeds rather than one password being a prefix of the other.
        Dim contextText As String = $"{ChaosPhraseVersion}{ControlChars.Lf}{outputLength}{ControlChars.Lf}{normalizedInput}"
        Dim contextBytes As Byte() = Encoding.UTF8.GetBytes(contextText)
        Dim derivedSeed As Byte() = Nothing
        ' A copy, so zeroing it in Finally does not destroy the shared static salt.
        Dim argon2Salt As Byte() = CType(ChaosPhraseSalt.Clone(), Byte())

        Try
            Using argon2 As New Argon2id(contextBytes)
                argon2.Salt = argon2Salt
                argon2.MemorySize = ChaosPhraseMemoryKiB
                argon2.Iterations = ChaosPhraseIterations
                argon2.DegreeOfParallelism = ChaosPhraseParallelism
                derivedSeed = argon2.GetBytes(ChaosPhraseSeedLength)
            End Using

            Return BuildChaosPhrasePassword(derivedSeed, outputLength)
        Finally
            ' Runs on success and on error, so the passage bytes, the salt copy and the seed never
            ' outlive the call.
            CryptographicOperations.ZeroMemory(contextBytes)
            CryptographicOperations.ZeroMemory(argon2Salt)
            If derivedSeed IsNot Nothing Then
                CryptographicOperations.ZeroMemory(derivedSeed)
            End If
        End Try
    End Function

    ''' <summary>
    ''' One character from each class comes first, the rest is filled from the 69-character pool,
    ''' and the same stream then shuffles all positions so the guaranteed characters do not stay at
    ''' the front. For 24 characters that is 4 guaranteed plus 20 from the pool. The context label
    ''' is part of the HMAC input, so changing it changes every output.
    ''' </summary>
    Private Function BuildChaosPhrasePassword(seed As Byte(), outputLength As Integer) As String
        Dim context As String = $"{ChaosPhraseVersion}|length={outputLength}|charset=compat-v1"
        Using entropyStream As New DeterministicByteStream(seed, context)
            Dim passwordCharacters As New List(Of Char)(outputLength)

            passwordCharacters.Add(SelectDeterministicCharacter(UpperChars, entropyStream))
            passwordCharacters.Add(SelectDeterministicCharacter(LowerChars, entropyStream))
            passwordCharacters.Add(SelectDeterministicCharacter(DigitChars, entropyStream))
            passwordCharacters.Add(SelectDeterministicCharacter(SymbolChars, entropyStream))

            While passwordCharacters.Count < outputLength
                passwordCharacters.Add(SelectDeterministicCharacter(AllPasswordChars, entropyStream))
            End While

            ' Der Seed steuert sowohl die Zeichenauswahl als auch die Stellenverteilung.
            For position As Integer = passwordCharacters.Count - 1 To 1 Step -1
                ' NextIndex(position + 1) returns 0 to position inclusive, the unbiased
                ' Fisher–Yates step; position 0 needs no swap.
                Dim swapPosition As Integer = entropyStream.NextIndex(position + 1)
                Dim swap As Char = passwordCharacters(position)
                passwordCharacters(position) = passwordCharacters(swapPosition)
                passwordCharacters(swapPosition) = swap
            Next

            Return New String(passwordCharacters.ToArray())
        End Using
    End Function

    Private Function SelectDeterministicCharacter(characterSet As String, stream As DeterministicByteStream) As Char
        Return characterSet(stream.NextIndex(characterSet.Length))
    End Function

    ''' <summary>
    ''' Rechecks availability even though the button is gated. An empty selection falls back to 7
    ''' words and separator "-", and fewer than 6 words is refused. Repeated indices are rejected
    ''' through the HashSet, so no word appears twice; with 8192 words repeats are rare and the loop
    ''' ends quickly.
    ''' </summary>
    Private Function GeneratePassphrase(entropyStream As DeterministicByteStream) As String
        If Not _isPassphraseWordlistAvailable OrElse _passphraseWords.Length <> 8192 Then
            Throw New InvalidOperationException("Die Passphrase-Wortliste fehlt oder ist ungültig." & Environment.NewLine &
                                                "Die Passphrase-Erzeugung wurde aus Sicherheitsgründen deaktiviert.")
        End If

        Dim wordCount As Integer = GetSelectedNumberFromComboBox(cmbWordCount, 7)
        Dim separator As String = GetSelectedComboText(cmbSeparator, "-")

        If wordCount < 6 Then
            Throw New InvalidOperationException("Eine Heimdall-Passphrase muss aus mindestens 6 Wörtern bestehen.")
        End If

        If wordCount > _passphraseWords.Length Then
            Throw New InvalidOperationException("Die gewählte Wortanzahl ist größer als die verfügbare Wortliste.")
        End If

        Dim selectedWords As New List(Of String)(wordCount)
        Dim usedIndexes As New HashSet(Of Integer)

        While selectedWords.Count < wordCount
            Dim index = GetRandomIndex(_passphraseWords.Length, entropyStream)
            If usedIndexes.Add(index) Then
                selectedWords.Add(_passphraseWords(index))
            End If
        End While

        Dim passphrase As String = String.Join(separator, selectedWords)

        If chkPassphraseNumber.IsChecked Then
            ' 10 plus an index from 0 to 89 gives 10 to 99, always two digits.
            Dim number As Integer = 10 + GetRandomIndex(90, entropyStream)
            passphrase &= separator & number.ToString()
        End If

        Return passphrase
    End Function

    ''' <summary>
    ''' Returns Nothing when mouse entropy does not apply, and callers then use
    ''' RandomNumberGenerator. Otherwise the samples are compressed with HMAC-SHA512 keyed by 64
    ''' fresh random bytes, so reusing the same samples still yields a different stream each time.
    ''' The context string keeps random-password and passphrase streams apart.
    ''' </summary>
    Private Function CreateOptionalMouseEntropyStream(context As String) As DeterministicByteStream
        If Not IsMouseEntropyRequiredForCurrentMode() Then
            Return Nothing
        End If

        ' An incomplete collection throws instead of falling back silently to system randomness.
        If Not IsMouseEntropyCollectionComplete() Then
            Dim remaining = Math.Max(0, RequiredMouseEntropyEvents - _mouseEntropyEventCount)
            Throw New InvalidOperationException($"Für die zusätzliche Mausentropie fehlen noch {remaining} geeignete Bewegungsereignisse.")
        End If

        ' ToArray returns a copy; the copy is wiped in Finally while the buffer itself stays for
        ' later generations.
        Dim mouseEntropy As Byte() = _mouseEntropyBuffer.ToArray()
        Dim extractionSalt As Byte() = RandomNumberGenerator.GetBytes(64)
        Dim info As Byte() = Encoding.UTF8.GetBytes($"{MouseEntropyVersion}|{context}|events={_mouseEntropyEventCount}")
        Dim extractionInput As Byte() = New Byte(info.Length + mouseEntropy.Length - 1) {}
        Dim userEntropyKey As Byte() = Nothing

        Try
            Buffer.BlockCopy(info, 0, extractionInput, 0, info.Length)
            Buffer.BlockCopy(mouseEntropy, 0, extractionInput, info.Length, mouseEntropy.Length)

            Using extractor As New HMACSHA512(extractionSalt)
                userEntropyKey = extractor.ComputeHash(extractionInput)
            End Using
            ' The stream clones this key, so wiping userEntropyKey in Finally after the return
            ' does not affect the returned stream.
            Return New DeterministicByteStream(userEntropyKey, $"{MouseEntropyVersion}|stream|{context}")
        Finally
            CryptographicOperations.ZeroMemory(mouseEntropy)
            CryptographicOperations.ZeroMemory(extractionSalt)
            CryptographicOperations.ZeroMemory(info)
            CryptographicOperations.ZeroMemory(extractionInput)
            If userEntropyKey IsNot Nothing Then
                CryptographicOperations.ZeroMemory(userEntropyKey)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both paths give uniform indices: RandomNumberGenerator.GetInt32 directly, or NextIndex
    ''' through rejection sampling.
    ''' </summary>
    Private Function GetRandomIndex(exclusiveMaximum As Integer, entropyStream As DeterministicByteStream) As Integer
        If entropyStream IsNot Nothing Then
            Return entropyStream.NextIndex(exclusiveMaximum)
        End If

        Return RandomNumberGenerator.GetInt32(exclusiveMaximum)
    End Function

    Private Function BuildRandomString(characterSet As String, length As Integer, entropyStream As DeterministicByteStream) As String
        Dim builder As New StringBuilder(length)

        For i As Integer = 1 To length
            Dim index As Integer = GetRandomIndex(characterSet.Length, entropyStream)
            builder.Append(characterSet(index))
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Keeps only the digit characters of the item text and parses them, so "8 Wörter" gives 8. No
    ''' digits or a value of 0 returns the fallback; all digits in the text are joined into one
    ''' number.
    ''' </summary>
    Private Function GetSelectedNumberFromComboBox(comboBox As ComboBox, fallback As Integer) As Integer
        If comboBox Is Nothing OrElse comboBox.SelectedItem Is Nothing Then
            Return fallback
        End If

        Dim selectedText As String = GetSelectedComboText(comboBox, String.Empty)
        Dim digits As String = New String(selectedText.Where(Function(c) Char.IsDigit(c)).ToArray())

        Dim value As Integer
        If Integer.TryParse(digits, value) AndAlso value > 0 Then
            Return value
        End If

        Return fallback
    End Function

    ''' <summary>
    ''' Returns the content of a ComboBoxItem, or otherwise the string form of the selected item.
    ''' </summary>
    Private Function GetSelectedComboText(comboBox As ComboBox, fallback As String) As String
        If comboBox Is Nothing OrElse comboBox.SelectedItem Is Nothing Then
            Return fallback
        End If

        Dim item As ComboBoxItem = TryCast(comboBox.SelectedItem, ComboBoxItem)
        If item IsNot Nothing Then
            Return Convert.ToString(item.Content)
        End If

        Return Convert.ToString(comboBox.SelectedItem)
    End Function

    ''' <summary>
    ''' Also disables copy, and HasGeneratedPassword relies on that to report no result.
    ''' </summary>
    Private Sub ResetStrengthDisplay()
        If prgStrength IsNot Nothing Then
            prgStrength.Value = 0
        End If
        If txtStrengthLabel IsNot Nothing Then
            txtStrengthLabel.Text = "KEINE BEWERTUNG"
        End If
        If txtStrengthPercent IsNot Nothing Then
            txtStrengthPercent.Text = "0 %"
        End If
        If txtStrengthMeta IsNot Nothing Then
            txtStrengthMeta.Text = "Kein Passwort erzeugt."
        End If
        If txtStrengthHint IsNot Nothing Then
            txtStrengthHint.Text = "Die Bewertung erscheint nach der Generierung."
        End If
        If btnCopy IsNot Nothing Then
            btnCopy.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' An empty password resets the meter instead of scoring it.
    ''' </summary>
    Private Sub UpdateStrengthDisplay(password As String, generatedMode As String)
        If String.IsNullOrEmpty(password) Then
            ResetStrengthDisplay()
            Return
        End If

        Dim info = EvaluatePasswordStrength(password, generatedMode)

        prgStrength.Value = info.Score
        txtStrengthLabel.Text = info.Label
        txtStrengthPercent.Text = $"{info.Score} %"
        txtStrengthMeta.Text = info.Meta
        txtStrengthHint.Text = info.Hint
    End Sub

    ''' <summary>
    ''' Dispatches by the mode tag set in btnGenerate_Click; any other tag falls back to the
    ''' structural heuristic.
    ''' </summary>
    Private Function EvaluatePasswordStrength(password As String, generatedMode As String) As PasswordStrengthInfo
        Select Case generatedMode
            Case "random"
                Return EvaluateRandomPasswordStrength(password)
            Case "passphrase"
                Return EvaluateGeneratedPassphraseStrength(password)
            Case "chaos"
                Return EvaluateChaosPhraseStrength(password)
            Case Else
                Return EvaluateVisiblePasswordStructure(password)
        End Select
    End Function

    ''' <summary>
    ''' Entropy comes from the pool size of the checked sets, not from the characters actually used:
    ''' 16 characters with all sets give 16 × log2(69) ≈ 97.7 bits, which scores 81 (STARK). The
    ''' checkboxes cannot change between generation and this call, because options stay locked until
    ''' Finally.
    ''' </summary>
    Private Function EvaluateRandomPasswordStrength(password As String) As PasswordStrengthInfo
        Dim poolSize As Integer = 0

        If chkUpper.IsChecked Then poolSize += UpperChars.Length
        If chkLower.IsChecked Then poolSize += LowerChars.Length
        If chkNumbers.IsChecked Then poolSize += DigitChars.Length
        If chkSymbols.IsChecked Then poolSize += SymbolChars.Length

        Dim entropyBits As Double = 0
        If poolSize > 1 Then
            entropyBits = password.Length * Math.Log(poolSize, 2)
        End If

        Dim hasUpper As Boolean = password.Any(Function(c) Char.IsUpper(c))
        Dim hasLower As Boolean = password.Any(Function(c) Char.IsLower(c))
        Dim hasDigits As Boolean = password.Any(Function(c) Char.IsDigit(c))
        ' Anything that is not a letter or digit counts as a symbol.
        Dim hasSymbols As Boolean = password.Any(Function(c) Not Char.IsLetterOrDigit(c))
        Dim meta As String = BuildStrengthMeta(password.Length, hasUpper, hasLower, hasDigits, hasSymbols)

        Return BuildEntropyStrengthInfo(entropyBits, meta,
                                        "Kryptografisch zufällig aus den aktivierten Zeichensätzen erzeugt.")
    End Function

    ''' <summary>
    ''' 7 words × log2(8192) = 91 bits; with the number, log2(90) ≈ 6.49 is added for 97.5 bits, and
    ''' 104 bits maps to 100, so the score is CInt(93.7) = 94.
    ''' </summary>
    Private Function EvaluateGeneratedPassphraseStrength(password As String) As PasswordStrengthInfo
        Dim wordCount As Integer = GetSelectedNumberFromComboBox(cmbWordCount, 7)
        Dim wordEntropy As Double = wordCount * Math.Log(_passphraseWords.Length, 2)
        Dim numberEntropy As Double = If(chkPassphraseNumber.IsChecked, Math.Log(90, 2), 0)
        Dim totalEntropy As Double = wordEntropy + numberEntropy

        ' CInt rounds half to even: 91 / 104 × 100 = 87.5 becomes 88.
        Dim score As Integer = CInt(totalEntropy / 104 * 100)
        score = Math.Max(0, Math.Min(100, score))

        Dim meta As String = $"{password.Length} Zeichen · {wordCount} Wörter · " &
                             $"{_passphraseWords.Length:N0} Begriffe · {totalEntropy:0.#} Bit"
        If chkPassphraseNumber.IsChecked Then
            meta &= " · Zufallszahl angehängt"
        End If

        Return New PasswordStrengthInfo With {
            .Score = score,
            .Label = GetStrengthLabel(score),
            .Meta = meta,
            .Hint = "Mathematisch aus Wortanzahl und Wortlistengröße berechnet. Die Wörter wurden kryptografisch zufällig und ohne Wiederholung ausgewählt."
        }
    End Function

    ''' <summary>
    ''' Strength is estimated from the passage, not the output: 1.25 bits per character plus 0.35
    ''' per distinct character, minus 8 each for a triple repeat or a 4-character sequence. A
    ''' 40-character passage with 18 distinct characters gives 56.3 bits and a score of 47
    ''' (BEGRENZT).
    ''' </summary>
    Private Function EvaluateChaosPhraseStrength(password As String) As PasswordStrengthInfo
        Dim phrase As String = If(txtChaosInput.Text, String.Empty).Normalize(NormalizationForm.FormKC)
        Dim distinctCount As Integer = phrase.Distinct().Count()
        Dim estimatedEntropy As Double = Math.Max(0, phrase.Length * 1.25 + distinctCount * 0.35)

        If HasRepeatedRun(phrase) Then estimatedEntropy -= 8
        If HasSimpleSequence(phrase) Then estimatedEntropy -= 8
        estimatedEntropy = Math.Max(0, estimatedEntropy)

        Dim result = BuildEntropyStrengthInfo(
            estimatedEntropy,
            $"{password.Length} Zeichen · ChaosPhrase v2 · Argon2id-gehärtet · alle Zeichenklassen",
            "Deterministisch: Entscheidend ist eine lange, ungewöhnliche und geheim gehaltene Textpassage.")

        ' The label comes out the same again; the hint is replaced completely, dropping the
        ' score-based text.
        result.Label = GetStrengthLabel(result.Score)
        result.Hint = "Mehr Ausgabelänge vergrößert das erzeugte Passwort, ersetzt aber keine starke Textpassage. Der wahrscheinlichste Angriff bleibt das Erraten der ursprünglichen Passage."
        Return result
    End Function

    ''' <summary>
    ''' Heuristic score: 2 per character, 10 per character class beyond the first, up to 15 for
    ''' uniqueness, minus penalties. "Passwort123" gives 22 + 20 + CInt(10/11 × 15) = 14, total 56
    ''' (SOLIDE).
    ''' </summary>
    Private Function EvaluateVisiblePasswordStructure(password As String) As PasswordStrengthInfo
        Dim length As Integer = password.Length
        Dim hasUpper As Boolean = password.Any(Function(c) Char.IsUpper(c))
        Dim hasLower As Boolean = password.Any(Function(c) Char.IsLower(c))
        Dim hasDigits As Boolean = password.Any(Function(c) Char.IsDigit(c))
        Dim hasSymbols As Boolean = password.Any(Function(c) Not Char.IsLetterOrDigit(c))
        Dim typeCount As Integer = 0

        If hasUpper Then typeCount += 1
        If hasLower Then typeCount += 1
        If hasDigits Then typeCount += 1
        If hasSymbols Then typeCount += 1

        Dim uniqueRatio As Double = password.Distinct().Count() / CDbl(Math.Max(1, length))
        Dim score As Integer = Math.Min(100, length * 2 + Math.Max(0, (typeCount - 1) * 10) + CInt(uniqueRatio * 15))

        If HasRepeatedRun(password) Then score -= 15
        If HasSimpleSequence(password) Then score -= 10
        score = Math.Max(0, Math.Min(100, score))

        Return New PasswordStrengthInfo With {
            .Score = score,
            .Label = GetStrengthLabel(score),
            .Meta = BuildStrengthMeta(length, hasUpper, hasLower, hasDigits, hasSymbols),
            .Hint = GetStrengthHint(score)
        }
    End Function

    ''' <summary>
    ''' Maps 1.2 bits to one point, so 120 bits or more scores 100; a non-blank extra hint is placed
    ''' before the score-based hint.
    ''' </summary>
    Private Function BuildEntropyStrengthInfo(entropyBits As Double,
                                             meta As String,
                                             additionalHint As String) As PasswordStrengthInfo
        Dim score As Integer = CInt(entropyBits / 1.2)
        score = Math.Max(0, Math.Min(100, score))

        Dim hint As String = GetStrengthHint(score)
        If Not String.IsNullOrWhiteSpace(additionalHint) Then
            hint = additionalHint & " " & hint
        End If

        Return New PasswordStrengthInfo With {
            .Score = score,
            .Label = GetStrengthLabel(score),
            .Meta = meta,
            .Hint = hint
        }
    End Function

    ''' <summary>
    ''' Bands: below 30, below 50, below 70, below 85, and 85 to 100.
    ''' </summary>
    Private Function GetStrengthLabel(score As Integer) As String
        If score < 30 Then
            Return "SCHWACH"
        ElseIf score < 50 Then
            Return "BEGRENZT"
        ElseIf score < 70 Then
            Return "SOLIDE"
        ElseIf score < 85 Then
            Return "STARK"
        Else
            Return "SEHR STARK"
        End If
    End Function

    Private Function GetStrengthHint(score As Integer) As String
        If score < 30 Then
            Return "Geringe Sicherheitsreserve. Mehr Länge oder einen größeren Zufallsraum wählen."
        ElseIf score < 50 Then
            Return "Begrenzte Sicherheitsreserve. Für wichtige Zugänge stärker erzeugen."
        ElseIf score < 70 Then
            Return "Brauchbare Reserve. Mehr Länge erhöht sie weiter."
        ElseIf score < 85 Then
            Return "Gute Sicherheitsreserve für ein zufällig erzeugtes Ergebnis."
        Else
            Return "Sehr hohe rechnerische Reserve bei geheimer und unveränderter Verwendung."
        End If
    End Function

    ''' <summary>
    ''' Mixed case becomes one part, and a single part is prefixed with "nur"; 12 characters with
    ''' lowercase and digits give "12 Zeichen · Kleinbuchstaben · Ziffern".
    ''' </summary>
    Private Function BuildStrengthMeta(length As Integer, hasUpper As Boolean, hasLower As Boolean, hasDigits As Boolean, hasSymbols As Boolean) As String
        Dim parts As New List(Of String)

        If hasUpper AndAlso hasLower Then
            parts.Add("Groß-/Kleinbuchstaben")
        ElseIf hasUpper Then
            parts.Add("Großbuchstaben")
        ElseIf hasLower Then
            parts.Add("Kleinbuchstaben")
        End If

        If hasDigits Then parts.Add("Ziffern")
        If hasSymbols Then parts.Add("Sonderzeichen")

        Dim typeText As String
        If parts.Count = 0 Then
            typeText = "keine erkannten Zeichentypen"
        ElseIf parts.Count = 1 Then
            typeText = "nur " & parts(0)
        Else
            typeText = String.Join(" · ", parts)
        End If

        Return $"{length} Zeichen · {typeText}"
    End Function

    ''' <summary>
    ''' True for three identical characters in a row: "aaa" matches, "aab" does not, and strings
    ''' shorter than 3 never match.
    ''' </summary>
    Private Function HasRepeatedRun(value As String) As Boolean
        For i As Integer = 2 To value.Length - 1
            If value(i) = value(i - 1) AndAlso value(i) = value(i - 2) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Lowercases invariantly and checks every 4-character window of the listed runs, so "xAbCd"
    ''' matches through "abcd", while "7890" does not because no listed run continues from 9 to 0.
    ''' </summary>
    Private Function HasSimpleSequence(value As String) As Boolean
        Dim lowered As String = value.ToLowerInvariant()
        Dim sequences As String() = {
            "0123456789",
            "9876543210",
            "abcdefghijklmnopqrstuvwxyz",
            "zyxwvutsrqponmlkjihgfedcba",
            "qwertyuiop",
            "poiuytrewq"
        }

        For Each sequence In sequences
            For i As Integer = 0 To sequence.Length - 4
                If lowered.Contains(sequence.Substring(i, 4), StringComparison.Ordinal) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        TryCopyGeneratedPassword()
    End Sub
    ''' <summary>
    ''' Must run after LoadPassphraseWordlist, since the passphrase tooltip depends on the load
    ''' result.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(rbRandom, "Zufallspasswort",
            "Erzeugt ein kryptografisch zufälliges Passwort aus den ausgewählten Zeichensätzen.")

        SetHeimdallToolTip(rbChaos, "ChaosPhrase",
            "Leitet aus einer Textpassage deterministisch ein Passwort ab. Dieselbe Passage und dieselbe Ausgabelänge ergeben dasselbe Ergebnis.")

        If _isPassphraseWordlistAvailable Then
            SetHeimdallToolTip(rbPassphrase, "Passphrase",
                "Erzeugt eine zufällige Passphrase aus der geprüften Heimdall-Wortliste.")
        Else
            SetHeimdallToolTip(rbPassphrase, "Passphrase nicht verfügbar",
                "Die Passphrase-Wortliste fehlt oder konnte nicht erfolgreich geprüft werden.")
        End If

        SetHeimdallToolTip(sldLength, "Passwortlänge",
            "Legt die Länge des zufällig erzeugten Passworts fest.")

        SetHeimdallToolTip(chkUpper, "Großbuchstaben",
            "Nimmt Großbuchstaben in den Zeichensatz auf. Bei aktivierter Option ist mindestens ein Großbuchstabe enthalten.")

        SetHeimdallToolTip(chkLower, "Kleinbuchstaben",
            "Nimmt Kleinbuchstaben in den Zeichensatz auf. Bei aktivierter Option ist mindestens ein Kleinbuchstabe enthalten.")

        SetHeimdallToolTip(chkNumbers, "Ziffern",
            "Nimmt Ziffern in den Zeichensatz auf. Bei aktivierter Option ist mindestens eine Ziffer enthalten.")

        SetHeimdallToolTip(chkSymbols, "Sonderzeichen",
            "Nimmt Sonderzeichen in den Zeichensatz auf. Bei aktivierter Option ist mindestens ein Sonderzeichen enthalten.")

        SetHeimdallToolTip(txtChaosInput, "Textpassage",
            "Die vollständige Eingabe einschließlich Leerzeichen, Schreibweise und Satzzeichen beeinflusst das reproduzierbare ChaosPhrase-Ergebnis.")

        SetHeimdallToolTip(cmbChaosLength, "ChaosPhrase-Ausgabelänge",
            "Legt die Länge des aus der Textpassage abgeleiteten Passworts fest.")

        SetHeimdallToolTip(cmbWordCount, "Wortanzahl",
            "Legt fest, aus wie vielen unterschiedlichen Wörtern die Passphrase besteht.")

        SetHeimdallToolTip(cmbSeparator, "Trennzeichen",
            "Legt das Zeichen fest, das die Wörter der Passphrase voneinander trennt.")

        SetHeimdallToolTip(chkPassphraseNumber, "Zufallszahl anhängen",
            "Fügt der Passphrase eine zufällig erzeugte zweistellige Zahl hinzu.")

        SetHeimdallToolTip(chkMouseEntropy, "Zusätzliche Mausentropie",
            "Mischt qualifizierte Mausbewegungen mit frischem kryptografischem Systemzufall. Für die Generierung werden 128 geeignete Bewegungsereignisse benötigt.")

        SetHeimdallToolTip(btnResetMouseEntropy, "Mausentropie zurücksetzen",
            "Löscht die bisher gesammelten Bewegungsdaten und startet die Sammlung erneut.")

        SetHeimdallToolTip(btnGenerate, "Passwort generieren",
            "Erzeugt mit den gewählten Einstellungen ein neues Passwort oder eine neue Passphrase.")

        SetHeimdallToolTip(btnCopy, "Ergebnis kopieren",
            "Kopiert das erzeugte Passwort in die Zwischenablage.")
    End Sub

    ''' <summary>
    ''' Styles are looked up by resource key; a missing key gives Nothing and the default look.
    ''' ShowOnDisabled lets disabled controls, such as the passphrase option without a list or a
    ''' not-yet-ready Generate button, still show their explanation.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim contentPanel As New StackPanel()
        Dim titleBlock As New TextBlock() With {
            .Text = title
        }

        Dim bodyBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 360
        }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        contentPanel.Children.Add(titleBlock)
        contentPanel.Children.Add(bodyBlock)

        element.ToolTip = New ToolTip() With {
            .Content = contentPanel
        }

        ToolTipService.SetShowOnDisabled(element, True)
    End Sub
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return

        ' GetEntryAssembly can return Nothing, for example under an unmanaged host, so the
        ' executing assembly serves as fallback.
        Dim executingAssembly As Assembly = Assembly.GetEntryAssembly()
        Dim runningAssembly As Assembly = If(executingAssembly, Assembly.GetExecutingAssembly())
        Dim assemblyVersion As Version = runningAssembly.GetName().Version

        txtFooterVersion.Text = If(assemblyVersion Is Nothing,
            "Heimdall",
            $"Heimdall V{FormatDisplayVersion(assemblyVersion)}")
    End Sub

    Private Shared Function FormatDisplayVersion(displayVersion As Version) As String
        If displayVersion Is Nothing Then Return String.Empty

        Dim visibleNumbers As New List(Of Integer) From {displayVersion.Major, displayVersion.Minor}

        If displayVersion.Build > 0 OrElse displayVersion.Revision > 0 Then
            visibleNumbers.Add(Math.Max(0, displayVersion.Build))
        End If

        If displayVersion.Revision > 0 Then
            visibleNumbers.Add(displayVersion.Revision)
        End If

        Return String.Join(".", visibleNumbers)
    End Function

    Private Sub SetStatus(message As String)
        If txtStatus Is Nothing Then Return
        ' A blank message falls back to the ready text.
        txtStatus.Text = If(String.IsNullOrWhiteSpace(message), "Bereit.", message)
    End Sub

    ''' <summary>
    ''' HMAC-SHA512 in counter mode: block n is HMAC(seed, context followed by n as a big-endian
    ''' 32-bit value), with n starting at 1, and each 64-byte block is handed out byte by byte. The
    ''' same seed and context always give the same sequence, which ChaosPhrase depends on.
    ''' </summary>
    Private NotInheritable Class DeterministicByteStream
        Implements IDisposable

        Private ReadOnly _hmac As HMACSHA512
        Private ReadOnly _contextBytes As Byte()
        Private _counter As UInteger
        Private _buffer As Byte() = Array.Empty(Of Byte)()
        Private _offset As Integer

        Public Sub New(seed As Byte(), context As String)
            If seed Is Nothing OrElse seed.Length = 0 Then
                Throw New ArgumentException("Der deterministische Seed fehlt.", NameOf(seed))
            End If
            ' The seed is cloned so callers can wipe their own array right after construction.
            _hmac = New HMACSHA512(CType(seed.Clone(), Byte()))
            _contextBytes = Encoding.UTF8.GetBytes(context)
        End Sub

        ''' <summary>
        ''' Rejection sampling avoids modulo bias: limit is the largest multiple of n not above
        ''' 2^32. For n = 69, 2^32 mod 69 = 58, so the top 58 values are drawn again; for n = 8192
        ''' the remainder is 0 and nothing is redrawn.
        ''' </summary>
        Public Function NextIndex(exclusiveMaximum As Integer) As Integer
            If exclusiveMaximum <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(exclusiveMaximum))
            End If

            Dim limit As ULong = 4294967296UL - (4294967296UL Mod CULng(exclusiveMaximum))
            Dim marker As ULong

            Do
                marker = NextUInt32()
            Loop While marker >= limit

            Return CInt(marker Mod CULng(exclusiveMaximum))
        End Function

        ''' <summary>
        ''' Builds the value from four bytes in big-endian order, so each 64-byte block yields 16
        ''' values.
        ''' </summary>
        Private Function NextUInt32() As UInteger
            Dim firstByte As UInteger = NextByte()
            Dim secondByte As UInteger = NextByte()
            Dim thirdByte As UInteger = NextByte()
            Dim fourthByte As UInteger = NextByte()
            Return (firstByte << 24) Or (secondByte << 16) Or (thirdByte << 8) Or fourthByte
        End Function

        Private Function NextByte() As Byte
            If _offset >= _buffer.Length Then
                Refill()
            End If

            Dim value As Byte = _buffer(_offset)
            _offset += 1
            Return value
        End Function

        ''' <summary>
        ''' The counter is incremented before use, so the first block uses 1; reversing on
        ''' little-endian machines makes the HMAC input identical on every platform. The previous
        ''' block is wiped before it is replaced.
        ''' </summary>
        Private Sub Refill()
            _counter += 1UI
            Dim counterBytes As Byte() = BitConverter.GetBytes(_counter)
            If BitConverter.IsLittleEndian Then
                Array.Reverse(counterBytes)
            End If

            Dim input As Byte() = New Byte(_contextBytes.Length + counterBytes.Length - 1) {}
            Buffer.BlockCopy(_contextBytes, 0, input, 0, _contextBytes.Length)
            Buffer.BlockCopy(counterBytes, 0, input, _contextBytes.Length, counterBytes.Length)

            If _buffer.Length > 0 Then
                CryptographicOperations.ZeroMemory(_buffer)
            End If

            _buffer = _hmac.ComputeHash(input)
            _offset = 0

            CryptographicOperations.ZeroMemory(input)
            CryptographicOperations.ZeroMemory(counterBytes)
        End Sub

        ''' <summary>
        ''' Wipes the current block and the context bytes before releasing the HMAC.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _buffer.Length > 0 Then
                CryptographicOperations.ZeroMemory(_buffer)
            End If

            If _contextBytes.Length > 0 Then
                CryptographicOperations.ZeroMemory(_contextBytes)
            End If

            _hmac.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Mutable so the ChaosPhrase evaluation can overwrite the label and hint after building it.
    ''' </summary>
    Private NotInheritable Class PasswordStrengthInfo
        Public Property Score As Integer
        Public Property Label As String = String.Empty
        Public Property Meta As String = String.Empty
        Public Property Hint As String = String.Empty
    End Class

    ' Sperrt während der Generierung die Optionen und setzt den IsGenerating-Status.
    Private Async Sub btnGenerate_Click(sender As Object, e As RoutedEventArgs)
        ' Ignores clicks while a generation is already running.
        If _isGenerating Then
            Return
        End If

        Dim password As String = String.Empty
        Dim generatedMode As String = String.Empty
        ' Set before Try so that Finally always clears it, whatever path the generation takes.
        _isGenerating = True

        Try
            ' Cleared first, so an old result never stays visible next to a new one or an error
            ' message.
            ClearGeneratedPassword()
            svGeneratorOptions.IsEnabled = False
            btnGenerate.IsEnabled = False

            If rbRandom.IsChecked Then
                generatedMode = "random"
                ' Using accepts Nothing; when a stream is present, it is disposed and wiped right
                ' after use.
                Using randomEntropy = CreateOptionalMouseEntropyStream("random-password")
                    password = GenerateRandomPassword(randomEntropy)
                End Using
                SetStatus("Zufallspasswort erzeugt.")
            ElseIf rbChaos.IsChecked Then
                generatedMode = "chaos"
                ' Control values are read on the UI thread before Task.Run, because the worker
                ' thread cannot touch WPF controls.
                Dim phraseText As String = If(txtChaosInput.Text, String.Empty)
                Dim outputLength As Integer = GetSelectedNumberFromComboBox(cmbChaosLength, 24)
                SetStatus("ChaosPhrase v2 wird mit Argon2id abgeleitet ...")
                txtStartZoneStatus.Text = "Sichere Ableitung läuft."
                ' Only this mode awaits; the 256 MiB Argon2id run happens on the thread pool so
                ' the UI stays responsive, while the other modes run synchronously.
                password = Await Task.Run(Function() GenerateChaosPhrasePassword(phraseText, outputLength))
                SetStatus("ChaosPhrase-v2-Passwort erzeugt.")
            ElseIf rbPassphrase.IsChecked Then
                generatedMode = "passphrase"
                Using passphraseEntropy = CreateOptionalMouseEntropyStream("passphrase")
                    password = GeneratePassphrase(passphraseEntropy)
                End Using
                SetStatus("Passphrase erzeugt.")
            End If

            ' If a discard arrived during the await, the result is never shown; Return still
            ' passes through Finally.
            If _discardPendingGeneration Then Return

            txtOutput.Text = password
            UpdateStrengthDisplay(password, generatedMode)
            btnCopy.IsEnabled = Not String.IsNullOrWhiteSpace(password)
            ' Raised while _isGenerating is still True, so listeners see no result yet; the raise
            ' in Finally is the one where HasGeneratedPassword reports True.
            RaiseEvent GeneratedPasswordAvailabilityChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            SetStatus("Fehler.")
            MessageBox.Show(ex.Message, "Heimdall", MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            ' Cleared before ClearSensitiveContent, which would otherwise return early and leave
            ' the inputs in place.
            _isGenerating = False
            svGeneratorOptions.IsEnabled = True
            UpdateGenerateReadiness()

            If _discardPendingGeneration Then
                ClearSensitiveContent()
            End If
            RaiseEvent GeneratedPasswordAvailabilityChanged(Me, EventArgs.Empty)
        End Try
    End Sub
End Class
