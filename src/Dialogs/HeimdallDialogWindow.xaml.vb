' A modal WPF dialog that is built entirely from a HeimdallDialogOptions object. The constructor
' normalizes the options, fills in the texts, icon, details, checkbox and countdown, and builds
' the button row; the Loaded handler then focuses the default button and starts a one-second timer
' when a countdown applies. Every way out writes into the shared Response object, which callers
' read once the window has closed: a button, the close button, Escape, the countdown running out,
' or any other close. CompleteDialog sets _isCompleting before it calls Close, so the Closing
' handler does not overwrite the chosen result with the cancel result. The timer tick, the input
' handlers and the mouse handlers share the countdown through _remainingSeconds and two flags.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace Dialogs

    ''' <summary>
    ''' Modernes, modales Dialogfenster für Heimdall.
    ''' </summary>
    Partial Public Class HeimdallDialogWindow
        Inherits Window


        ' -------------------------------------------------------
        ' FELDER
        ' -------------------------------------------------------
        Private ReadOnly _options As HeimdallDialogOptions
        ''' <summary>
        ''' Created once and handed out by the Response property; its fields are written only when
        ''' the dialog completes or closes.
        ''' </summary>
        Private ReadOnly _response As New HeimdallDialogResponse()
        ''' <summary>
        ''' Ticks once per second on the UI dispatcher; it is started in Loaded rather than here, so
        ''' counting begins only after the window is shown.
        ''' </summary>
        Private ReadOnly _countdownTimer As DispatcherTimer
        ''' <summary>
        ''' Seconds still to wait; set only when a countdown is configured and lowered by one per
        ''' tick.
        ''' </summary>
        Private _remainingSeconds As Integer
        ''' <summary>
        ''' Set by CompleteDialog before Close, so a second completion is ignored (for example
        ''' Escape right after a button click, or a late tick), and the Closing handler knows the
        ''' response is already filled.
        ''' </summary>
        Private _isCompleting As Boolean
        ''' <summary>
        ''' Once set it is never cleared, so the countdown never resumes and the mouse-over pause
        ''' handlers ignore it from then on.
        ''' </summary>
        Private _countdownStoppedByUser As Boolean
        ''' <summary>
        ''' True while the mouse is over the window; the tick handler also checks it, in addition to
        ''' the timer being stopped.
        ''' </summary>
        Private _countdownPausedByMouse As Boolean


        ' -------------------------------------------------------
        ' KONSTRUKTOR
        ' -------------------------------------------------------
        Public Sub New(options As HeimdallDialogOptions)
            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            InitializeComponent()

            _options = options
            ' Normalize runs before any option is read, so all configuration below sees the
            ' normalized values.
            _options.Normalize()
            _countdownTimer = New DispatcherTimer(DispatcherPriority.Normal) With {
                .Interval = TimeSpan.FromSeconds(1)
            }

            ' This handler is removed again in Window_Closed.
            AddHandler _countdownTimer.Tick, AddressOf CountdownTimer_Tick

            ' Configuration and button building happen before Loaded, because FocusDefaultButton
            ' in Loaded needs the buttons to exist already.
            ConfigureDialog()
            BuildButtons()

            AddHandler Loaded, AddressOf HeimdallDialogWindow_Loaded
            ' Closing catches closes that bypass CompleteDialog, such as Alt+F4 or the owner
            ' closing.
            AddHandler Closing, AddressOf HeimdallDialogWindow_Closing
        End Sub


        ' -------------------------------------------------------
        ' ÖFFENTLICHE EIGENSCHAFTEN
        ' -------------------------------------------------------
        Public ReadOnly Property Response As HeimdallDialogResponse
            Get
                ' Meaningful only after the window has closed; before that its fields keep their
                ' initial values.
                Return _response
            End Get
        End Property


        ' -------------------------------------------------------
        ' KONFIGURIERUNG
        ' -------------------------------------------------------
        Private Sub ConfigureDialog()
            ' MinWidth is at least 420, MaxWidth is at least MinWidth, and Width is 600 clamped
            ' into that range. Options Min 300 / Max 500 give 420 / 500 / 500; options Min 700 /
            ' Max 650 give 700 / 700 / 700.
            MinWidth = Math.Max(420, _options.MinDialogWidth)
            MaxWidth = Math.Max(MinWidth, _options.MaxDialogWidth)
            Width = Math.Min(Math.Max(600, MinWidth), MaxWidth)

            txtTitle.Text = _options.Title
            txtMessage.Text = _options.Message
            txtDetails.Text = _options.Details

            ConfigureTypeVisuals()
            ConfigureDetails()
            ConfigureDoNotAskAgain()
            ConfigureCountdown()
        End Sub

        ''' <summary>
        ''' Maps the dialog type to a fixed colour and symbol; any other type uses the theme's
        ''' BrushAccent resource, or a fixed fallback colour if that resource is missing.
        ''' </summary>
        Private Sub ConfigureTypeVisuals()
            Dim it As Brush
            Dim s As String

            Select Case _options.DialogType
                Case HeimdallDialogType.Success
                    it = CreateBrush("#2F855A")
                    s = "✓"

                Case HeimdallDialogType.Warning
                    it = CreateBrush("#B7791F")
                    s = "!"

                Case HeimdallDialogType.Error
                    it = CreateBrush("#A63D4A")
                    s = "×"

                Case HeimdallDialogType.Question
                    it = CreateBrush("#5B6FA8")
                    s = "?"

                Case Else
                    it = TryFindBrush("BrushAccent", "#4F7FA6")
                    s = "i"
            End Select

            bdIcon.Background = it
            txtIcon.Text = s
        End Sub

        Private Sub ConfigureDetails()
            ' Details made only of whitespace count as no details.
            Dim hasDetails As Boolean = Not String.IsNullOrWhiteSpace(_options.Details)
            DetailsHost.Visibility = If(hasDetails, Visibility.Visible, Visibility.Collapsed)
            ' The copy button's visibility follows its own option, independently of whether
            ' details exist.
            btnCopyDetails.Visibility = If(_options.ShowCopyDetailsButton, Visibility.Visible, Visibility.Collapsed)

            ' Details start expanded only when they exist and the option asks for it; otherwise
            ' they start collapsed. Either call also sets the toggle button's caption.
            If hasDetails AndAlso _options.IsDetailsExpanded Then
                SetDetailsExpanded(True)
            Else
                SetDetailsExpanded(False)
            End If
        End Sub

        Private Sub ConfigureDoNotAskAgain()
            chkDoNotAskAgain.Visibility = If(_options.ShowDoNotAskAgain, Visibility.Visible, Visibility.Collapsed)
            chkDoNotAskAgain.Content = _options.DoNotAskAgainText
        End Sub

        Private Sub ConfigureCountdown()
            ' A countdown needs positive seconds and an action other than None; Loaded checks the
            ' same condition before starting the timer.
            If _options.CountdownSeconds <= 0 OrElse _options.CountdownAction = HeimdallDialogCountdownAction.None Then
                CountdownHost.Visibility = Visibility.Collapsed
                Return
            End If

            _remainingSeconds = _options.CountdownSeconds
            CountdownHost.Visibility = Visibility.Visible
            prgCountdown.Visibility = If(_options.ShowCountdownProgress, Visibility.Visible, Visibility.Collapsed)
            ' The bar runs from the full count down toward zero; with 10 seconds it starts at 10
            ' and shows 1 on the last tick before the action fires.
            prgCountdown.Maximum = CDbl(_options.CountdownSeconds)
            prgCountdown.Value = CDbl(_remainingSeconds)
            UpdateCountdownText()
        End Sub


        ' -------------------------------------------------------
        ' BUTTONS AUFBAUEN
        ' -------------------------------------------------------
        Private Sub BuildButtons()
            ' Clearing first means a second call rebuilds the row instead of appending to it.
            ButtonHost.Children.Clear()

            ' Custom buttons replace the standard set entirely and are added in the order they are
            ' defined.
            If _options.HasCustomButtons() Then
                For Each en As HeimdallDialogButtonDefinition In _options.CustomButtons
                    AddDialogButton(en.Caption, en.Result)
                Next

                Return
            End If

            ' Within each set the cancel or negative choice is added first and the positive choice
            ' last; a Buttons value not listed here produces no buttons.
            Select Case _options.Buttons
                Case HeimdallDialogButtons.OK
                    AddDialogButton("OK", HeimdallDialogResult.OK)

                Case HeimdallDialogButtons.OKCancel
                    AddDialogButton("Abbrechen", HeimdallDialogResult.Cancel)
                    AddDialogButton("OK", HeimdallDialogResult.OK)

                Case HeimdallDialogButtons.YesNo
                    AddDialogButton("Nein", HeimdallDialogResult.No)
                    AddDialogButton("Ja", HeimdallDialogResult.Yes)

                Case HeimdallDialogButtons.YesNoCancel
                    AddDialogButton("Abbrechen", HeimdallDialogResult.Cancel)
                    AddDialogButton("Nein", HeimdallDialogResult.No)
                    AddDialogButton("Ja", HeimdallDialogResult.Yes)

                Case HeimdallDialogButtons.RetryCancel
                    AddDialogButton("Abbrechen", HeimdallDialogResult.Cancel)
                    AddDialogButton("Wiederholen", HeimdallDialogResult.Retry)

            End Select
        End Sub

        Private Sub AddDialogButton(caption As String, result As HeimdallDialogResult)
            ' Tag carries the result for DialogButton_Click. IsDefault marks the button matching
            ' DefaultResult, so Enter activates it and FocusDefaultButton can find it.
            Dim button As New Button With {
                .Content = caption,
                .Tag = result,
                .MinWidth = 104,
                .Height = 36,
                .Margin = New Thickness(8, 0, 0, 0),
                .Padding = New Thickness(16, 0, 16, 0),
                .IsDefault = (result = _options.DefaultResult)
            }

            button.Style = ResolveButtonStyle(result)
            AddHandler button.Click, AddressOf DialogButton_Click
            ButtonHost.Children.Add(button)
        End Sub

        Private Function ResolveButtonStyle(result As HeimdallDialogResult) As Style
            Dim tk As String

            ' Danger wins over primary. With IsDestructiveAction, YesNo and DefaultResult No, "Ja"
            ' gets the danger style and "Nein" the primary style.
            If _options.IsDestructiveAction AndAlso IsPositiveActionResult(result) Then
                tk = "DangerActionButton"

            ElseIf result = _options.DefaultResult Then
                tk = "PrimaryActionButton"

            Else
                tk = "SecondaryActionButton"
            End If

            ' If the key is not found, TryCast yields Nothing and the button falls back to its
            ' default look.
            Return TryCast(TryFindResource(tk), Style)
        End Function


        ' -------------------------------------------------------
        ' EVENTS
        ' -------------------------------------------------------
        Private Sub HeimdallDialogWindow_Loaded(sender As Object, e As RoutedEventArgs)
            FocusDefaultButton()

            If _options.CountdownSeconds > 0 AndAlso _options.CountdownAction <> HeimdallDialogCountdownAction.None Then
                _countdownTimer.Start()
            End If
        End Sub

        Private Sub FocusDefaultButton()
            ' The first default button found gets focus; if there is none, focus is left
            ' unchanged.
            For Each en As UIElement In ButtonHost.Children
                Dim candidate As Button = TryCast(en, Button)

                If candidate IsNot Nothing AndAlso candidate.IsDefault Then
                    candidate.Focus()
                    Return
                End If
            Next
        End Sub

        Private Sub DialogButton_Click(sender As Object, e As RoutedEventArgs)
            Dim btn As Button = TryCast(sender, Button)
            Dim ltg As Object
            Dim hsr As HeimdallDialogResult

            If btn Is Nothing OrElse btn.Tag Is Nothing Then
                Return
            End If

            ltg = btn.Tag
            ' Tag holds the enum value boxed by AddDialogButton, converted back through its
            ' integer value.
            hsr = CType(CInt(ltg), HeimdallDialogResult)

            CompleteDialog(hsr, False)
        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
            ' The header's close button counts as cancelling, not as a timeout.
            CompleteDialog(_options.CancelResult, False)
        End Sub

        Private Sub Header_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            If e.LeftButton = MouseButtonState.Pressed Then
                Try
                    ' DragMove throws InvalidOperationException when the left button is no longer
                    ' down at that moment; the exception is swallowed so the dialog stays open.
                    DragMove()
                Catch e1 As InvalidOperationException
                End Try
            End If
        End Sub

        Private Sub btnToggleDetails_Click(sender As Object, e As RoutedEventArgs)
            ' Toggles based on the panel's current visibility, so the button needs no separate
            ' state.
            SetDetailsExpanded(DetailsPanel.Visibility <> Visibility.Visible)
        End Sub

        Private Sub SetDetailsExpanded(isExpanded As Boolean)
            DetailsPanel.Visibility = If(isExpanded, Visibility.Visible, Visibility.Collapsed)
            btnToggleDetails.Content = If(isExpanded, "Technische Details ausblenden", "Technische Details anzeigen")
        End Sub

        Private Sub btnCopyDetails_Click(sender As Object, e As RoutedEventArgs)
            Dim message As String = BuildClipboardText()

            Try
                ' The clipboard can be held by another process; a failure is reported in the
                ' status text instead of escaping the handler.
                Clipboard.SetText(message)
                txtCopyStatus.Text = "Details wurden kopiert."

            Catch ex As Exception
                txtCopyStatus.Text = "Kopieren war nicht möglich."
            End Try
        End Sub

        Private Function BuildClipboardText() As String
            Dim sbr As New StringBuilder
            sbr.AppendLine(_options.Title)
            ' The underline is as long as the title, but at least 8 dashes: "Fehler" (6
            ' characters) gets 8, and a 20-character title gets 20.
            sbr.AppendLine(New String("-"c, Math.Max(8, _options.Title.Length)))
            sbr.AppendLine(_options.Message)

            If Not String.IsNullOrWhiteSpace(_options.Details) Then
                sbr.AppendLine()
                sbr.AppendLine("Technische Details:")
                sbr.AppendLine(_options.Details)
            End If

            sbr.AppendLine()
            ' The timestamp records when the text was copied, not when the dialog opened.
            sbr.AppendLine("Zeitpunkt: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))

            Return sbr.ToString()
        End Function

        Private Sub CountdownTimer_Tick(sender As Object, e As EventArgs)
            ' Also catches a tick that arrives after the countdown was stopped or paused.
            If _countdownStoppedByUser OrElse _countdownPausedByMouse Then
                Return
            End If

            ' With 3 seconds, the first two ticks show 2 and 1; the third reaches 0, so the action
            ' fires and 0 is never displayed.
            _remainingSeconds -= 1

            If _remainingSeconds <= 0 Then
                _countdownTimer.Stop()
                ExecuteCountdownAction()
                Return
            End If

            prgCountdown.Value = CDbl(_remainingSeconds)
            UpdateCountdownText()
        End Sub

        Private Sub ExecuteCountdownAction()
            ' Default and cancel actions take those results. CloseDialog uses TimeoutResult, or
            ' CancelResult when that is None. Any other action keeps TimeoutResult.
            Dim res As HeimdallDialogResult = _options.TimeoutResult

            Select Case _options.CountdownAction
                Case HeimdallDialogCountdownAction.TriggerDefaultButton
                    res = _options.DefaultResult

                Case HeimdallDialogCountdownAction.TriggerCancelButton
                    res = _options.CancelResult

                Case HeimdallDialogCountdownAction.CloseDialog
                    If res = HeimdallDialogResult.None Then
                        res = _options.CancelResult
                    End If

            End Select

            ' Only this path reports WasTimedOut as true.
            CompleteDialog(res, True)
        End Sub

        Private Sub UpdateCountdownText()
            ' The singular is used only for exactly one second.
            Dim unit As String = If(_remainingSeconds = 1, "Sekunde", "Sekunden")
            Dim target As String = GetResultLabel(_options.TimeoutResult)

            Select Case _options.CountdownAction
                Case HeimdallDialogCountdownAction.TriggerDefaultButton
                    target = GetResultLabel(_options.DefaultResult)
                    txtCountdown.Text = target & " wird in " & _remainingSeconds.ToString() & " " & unit & " automatisch gewählt."

                Case HeimdallDialogCountdownAction.TriggerCancelButton
                    target = GetResultLabel(_options.CancelResult)
                    txtCountdown.Text = target & " wird in " & _remainingSeconds.ToString() & " " & unit & " automatisch gewählt."

                Case Else
                    txtCountdown.Text = "Dieses Fenster schließt sich in " & _remainingSeconds.ToString() & " " & unit & "."
            End Select
        End Sub

        Private Sub StopCountdownByUser()
            ' Acts at most once, and only when the option allows it and a countdown was
            ' configured. The preview events call it for any key or mouse press, including the
            ' click on a dialog button itself.
            If Not _options.StopCountdownOnUserInput OrElse _countdownStoppedByUser OrElse _options.CountdownSeconds <= 0 Then
                Return
            End If

            _countdownStoppedByUser = True
            _countdownTimer.Stop()
            txtCountdown.Text = "Automatische Aktion angehalten."
            ' Freezes the bar at the seconds left when the user interrupted it.
            prgCountdown.Value = CDbl(_remainingSeconds)
        End Sub

        Private Sub Window_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
            StopCountdownByUser()
        End Sub

        Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            StopCountdownByUser()

            If e.Key = Key.Escape Then
                e.Handled = True
                CompleteDialog(_options.CancelResult, False)
            End If
        End Sub

        Private Sub Window_MouseEnter(sender As Object, e As MouseEventArgs)
            ' Pausing requires the option, a configured countdown, and no earlier stop by the
            ' user.
            If Not _options.PauseCountdownOnMouseOver OrElse _countdownStoppedByUser OrElse _options.CountdownSeconds <= 0 Then
                Return
            End If

            _countdownPausedByMouse = True
            _countdownTimer.Stop()
            txtCountdown.Text = "Countdown pausiert."
        End Sub

        Private Sub Window_MouseLeave(sender As Object, e As MouseEventArgs)
            If Not _options.PauseCountdownOnMouseOver OrElse _countdownStoppedByUser OrElse _options.CountdownSeconds <= 0 Then
                Return
            End If

            ' The pause flag is cleared even when no action is configured; only then does resuming
            ' go ahead.
            _countdownPausedByMouse = False

            If _options.CountdownAction = HeimdallDialogCountdownAction.None Then
                Return
            End If

            ' The text is restored because pausing replaced it; a restarted DispatcherTimer waits
            ' a full interval, so the part-second before the pause is not carried over.
            UpdateCountdownText()
            _countdownTimer.Start()
        End Sub

        ''' <summary>
        ''' The single point where a deliberate outcome is recorded. The flag is set before Close,
        ''' because Close raises Closing synchronously.
        ''' </summary>
        Private Sub CompleteDialog(result As HeimdallDialogResult, wasTimedOut As Boolean)
            If _isCompleting Then
                Return
            End If

            _isCompleting = True
            _countdownTimer.Stop()
            _response.Result = result
            ' The checkbox is read even when hidden; an indeterminate state counts as false.
            _response.DoNotAskAgain = chkDoNotAskAgain.IsChecked.GetValueOrDefault(False)
            _response.WasTimedOut = wasTimedOut
            Close()
        End Sub

        ''' <summary>
        ''' Records the cancel result for closes that did not go through CompleteDialog; it does not
        ''' prevent the window from closing.
        ''' </summary>
        Private Sub HeimdallDialogWindow_Closing(sender As Object, e As CancelEventArgs)
            If _isCompleting Then
                Return
            End If

            _response.Result = _options.CancelResult
            _response.DoNotAskAgain = chkDoNotAskAgain.IsChecked.GetValueOrDefault(False)
            _response.WasTimedOut = False
        End Sub

        Private Sub Window_Closed(sender As Object, e As EventArgs)
            ' Stopping and unhooking the timer ensures no tick reaches a closed window.
            _countdownTimer.Stop()
            RemoveHandler _countdownTimer.Tick, AddressOf CountdownTimer_Tick
        End Sub


        ' -------------------------------------------------------
        ' HELFER
        ' -------------------------------------------------------
        Private Shared Function IsPositiveActionResult(result As HeimdallDialogResult) As Boolean
            ' Used only to choose the danger style for destructive dialogs.
            Return result = HeimdallDialogResult.OK OrElse
                   result = HeimdallDialogResult.Yes OrElse
                   result = HeimdallDialogResult.Retry
        End Function

        Private Function GetResultLabel(result As HeimdallDialogResult) As String
            ' Custom captions are checked first so the countdown text names the button as it is
            ' labelled, and the first matching definition wins. Otherwise fixed German labels
            ' apply, and any other result, such as None, reads "Schließen".
            If _options.HasCustomButtons() Then
                For Each en As HeimdallDialogButtonDefinition In _options.CustomButtons
                    If en.Result = result Then
                        Return en.Caption
                    End If
                Next
            End If

            Select Case result
                Case HeimdallDialogResult.OK : Return "OK"
                Case HeimdallDialogResult.Cancel : Return "Abbrechen"
                Case HeimdallDialogResult.Yes : Return "Ja"
                Case HeimdallDialogResult.No : Return "Nein"
                Case HeimdallDialogResult.Retry : Return "Wiederholen"
            End Select

            Return "Schließen"
        End Function

        Private Function TryFindBrush(resourceKey As String, fallbackColor As String) As Brush
            ' A theme resource is used only if it is a Brush; otherwise the fixed colour applies.
            Dim ony As Brush = TryCast(TryFindResource(resourceKey), Brush)

            If ony Is Nothing Then
                Return CreateBrush(fallbackColor)
            End If

            Return ony
        End Function

        Private Shared Function CreateBrush(hexColor As String) As Brush
            ' ConvertFromString throws on a malformed string; every caller here passes a fixed hex
            ' literal.
            Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(hexColor), Color))
        End Function

    End Class

End Namespace
