' Re-encrypts the collected HCF files under a new password, either in place or into a separate
' output folder, and can delete (and first overwrite) the originals afterwards. Every input
' handler ends in UpdateUiState and UpdateSummary, which recompute the enabled states and the
' start-zone readiness from GetStartMissingReason. btnStartRewrap_Click resolves the old
' credential and the new key on the UI thread, then runs RewrapSingleFile for each file on a
' worker task. The worker reports log lines, errors and progress back through an IProgress
' callback. Key material and password bytes are kept in byte arrays that are zeroed in Finally
' blocks when a file or the whole run ends. A live log buffer capped at 500 lines and a separate
' per-run error list feed the log list box, which can switch between the two views.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class RewrapView

    ''' <summary>
    ''' Set for the whole run in btnStartRewrap_Click and cleared only in its innermost Finally. A
    ''' second click is ignored while it is set, and so are the generator handlers, so the
    ''' new-password fields stay as they were when the run started.
    ''' </summary>
    Private _operationRunning As Boolean = False
    ''' <summary>
    ''' Remembers the button that opened the help slider last, so RewrapHelpSlider_Closed can return
    ''' keyboard focus to it. It stays Nothing if the sender was not a Button.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Each flag says whether the matching password is currently shown as plain text in its TextBox
    ''' twin rather than in the PasswordBox.
    ''' </summary>
    Private _showCurrentPassword As Boolean
    Private _showNewPassword As Boolean
    Private _showRepeatPassword As Boolean
    ''' <summary>
    ''' Re-entrancy guard. It is True while code itself copies text between a PasswordBox and its
    ''' plain TextBox, so the change event raised by that copy does not copy the text straight back.
    ''' </summary>
    Private _syncingPasswordFields As Boolean

    ''' <summary>
    ''' Loaded can fire more than once for the same view. These flags keep the subscriptions from
    ''' being added twice and let Unloaded remove only what was actually added.
    ''' </summary>
    Private _collectionHandlerRegistered As Boolean = False
    Private _logHandlerRegistered As Boolean = False

    ''' <summary>
    ''' Drives the progress border, header, detail text and bar. It is created in the constructor
    ''' before ResetProgressDisplay uses it.
    ''' </summary>
    Private _progressDisplay As ProgressDisplayHelper

    ''' <summary>
    ''' State for the collector/log split animation. Start and target heights are captured once per
    ''' toggle and interpolated by CollectorAnimation_Tick; the timer is Nothing whenever no
    ''' animation is running.
    ''' </summary>
    Private _isCollectorCollapsed As Boolean = False
    Private _collectorAnimationTimer As DispatcherTimer
    Private _collectorAnimationStart As DateTime
    Private _collectorStartHeight As Double
    Private _collectorTargetHeight As Double
    Private _logStartHeight As Double
    Private _logTargetHeight As Double
    ''' <summary>
    ''' Pixel height of a collapsed row. It is also the lower bound for both rows during the
    ''' animation and part of the minimum grid height needed before animating at all.
    ''' </summary>
    Private Const CollectorCollapsedHeight As Double = 80
    Private Const CollectorAnimationMilliseconds As Double = 220
    ''' <summary>
    ''' Upper bound for both the retained log buffer and the list box items; the oldest lines are
    ''' dropped first.
    ''' </summary>
    Private Const MaxLiveLogLines As Integer = 500
    ''' <summary>
    ''' Keeps the full live log even while the error view is shown, so switching back can rebuild
    ''' the list from it.
    ''' </summary>
    Private ReadOnly _liveLogLines As New List(Of String)()
    ''' <summary>
    ''' Holds the errors of the current run only. BeginOperationLog and btnClearLog_Click clear it,
    ''' and its count drives the error button caption and enabled state.
    ''' </summary>
    Private ReadOnly _operationErrors As New List(Of OperationErrorInfo)()
    ''' <summary>
    ''' True while lstLog shows the error view. Live lines are still buffered during that time but
    ''' are not added to the list.
    ''' </summary>
    Private _showErrorsOnly As Boolean = False

    ''' <summary>
    ''' One failed file as reported by the worker; RenderErrorLog turns each instance into a
    ''' five-line block.
    ''' </summary>
    Private NotInheritable Class OperationErrorInfo
        Public Property CurrentIndex As Integer
        Public Property TotalCount As Integer
        Public Property SourcePath As String
        Public Property OutputPath As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Shared by all help buttons. It remembers the sender so focus can be restored later, then
    ''' asks the slider to show the help page at the given relative JSON path.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        RewrapHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub CurrentProtectionHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Rewrap/AktuellerSchutz.json")
    End Sub

    Private Sub NewProtectionHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Rewrap/NeuerSchutz.json")
    End Sub

    Private Sub ProtectionModeHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Rewrap/Schutzmodus.json")
    End Sub

    Private Sub OutputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Rewrap/Ausgabe.json")
    End Sub

    Private Sub DeleteHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Rewrap/LoeschenUndUeberschreiben.json")
    End Sub

    ''' <summary>
    ''' Puts focus back on the help button that opened the slider; nothing happens if the sender was
    ''' not a Button.
    ''' </summary>
    Private Sub RewrapHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Ignored during a run, so the new-password fields keep the values the run started with.
    ''' </summary>
    Private Sub GenerateNewPassword_Click(sender As Object, e As RoutedEventArgs)
        If _operationRunning Then Exit Sub
        RewrapPasswordGeneratorSlider.ShowGenerator()
    End Sub


    ''' <summary>
    ''' Writes the chosen password into both new-password boxes, so the repeat check in
    ''' GetStartMissingReason passes at once, then refreshes readiness and the summary.
    ''' </summary>
    Private Sub PasswordGenerator_PasswordSelected(sender As Object, e As PasswordSelectedEventArgs)
        If _operationRunning Then Exit Sub

        txtNewPassword.Password = e.Password
        txtNewPasswordRepeat.Password = e.Password
        UpdateUiState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Returns focus to whichever twin of the new-password field is currently visible, so focus
    ''' never lands on a collapsed control.
    ''' </summary>
    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        If _showNewPassword Then
            txtNewPasswordVisible.Focus()
        Else
            txtNewPassword.Focus()
        End If
    End Sub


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
    ''' Switches one password between its PasswordBox and its plain TextBox. Showing copies the
    ''' password into the TextBox and puts the caret at the end. Hiding clears the TextBox, so no
    ''' plain copy remains in it. Returns without doing anything if any of the three controls is
    ''' missing.
    ''' </summary>
    Private Sub SetFieldVisibility(
    passwordBox As PasswordBox,
    textBox As TextBox,
    toggleButton As Button,
    showPlainText As Boolean,
    Optional focusField As Boolean = False)

        If passwordBox Is Nothing OrElse textBox Is Nothing OrElse toggleButton Is Nothing Then Exit Sub

        ' The flag must be raised before Text is set or Clear is called. Without it,
        ' VisiblePassword_TextChanged would copy the TextBox back, and Clear would blank the real
        ' password. Finally lowers the flag even if focusing throws.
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

                If focusField Then
                    passwordBox.Focus()
                End If
            End If
        Finally
            _syncingPasswordFields = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies a PasswordBox change into its visible twin only when that password is in plain-text
    ''' mode and the change did not come from the mirroring itself. InputChanged runs in every case,
    ''' so readiness stays current.
    ''' </summary>
    Private Sub PasswordFieldChanged(sender As Object, e As RoutedEventArgs)
        If Not _syncingPasswordFields Then
            Dim visibleBox As TextBox = Nothing

            If sender Is txtPassword AndAlso _showCurrentPassword Then
                visibleBox = txtCurrentPasswordVisible
            ElseIf sender Is txtNewPassword AndAlso _showNewPassword Then
                visibleBox = txtNewPasswordVisible
            ElseIf sender Is txtNewPasswordRepeat AndAlso _showRepeatPassword Then
                visibleBox = txtNewPasswordRepeatVisible
            End If

            If visibleBox IsNot Nothing Then
                _syncingPasswordFields = True
                Try
                    visibleBox.Text = DirectCast(sender, PasswordBox).Password
                Finally
                    _syncingPasswordFields = False
                End Try
            End If
        End If

        InputChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reverse direction of PasswordFieldChanged: text typed in plain-text mode is written into the
    ''' matching PasswordBox while the guard flag is up. Senders other than the three visible boxes
    ''' are ignored.
    ''' </summary>
    Private Sub VisiblePassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _syncingPasswordFields Then Exit Sub

        Dim passwordBox As PasswordBox = Nothing

        If sender Is txtCurrentPasswordVisible Then
            passwordBox = txtPassword
        ElseIf sender Is txtNewPasswordVisible Then
            passwordBox = txtNewPassword
        ElseIf sender Is txtNewPasswordRepeatVisible Then
            passwordBox = txtNewPasswordRepeat
        End If

        If passwordBox IsNot Nothing Then
            _syncingPasswordFields = True
            Try
                passwordBox.Password = DirectCast(sender, TextBox).Text
            Finally
                _syncingPasswordFields = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets the collection view to decrypt-input filtering and builds the progress helper over the
    ''' four progress controls. ResetProgressDisplay must come after this, since it calls into
    ''' _progressDisplay.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        If collectionView IsNot Nothing Then
            collectionView.FilterMode = DataCollectionView.CollectionFilterMode.DecryptInput
        End If
        _progressDisplay = New ProgressDisplayHelper(
            bdProgressPanel,
            txtProgressHeader,
            txtProgressDetail,
            prgProcessing
        )

        ResetProgressDisplay()
    End Sub

    ''' <summary>
    ''' Subscribes to the collection and log events once, applies the default credential choice,
    ''' then runs all state updates so the controls match the inputs before the first edit.
    ''' </summary>
    Private Sub RewrapView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If collectionView IsNot Nothing AndAlso Not _collectionHandlerRegistered Then
            AddHandler collectionView.CollectionChanged, AddressOf CollectionView_CollectionChanged
            AddHandler collectionView.ToggleRequested, AddressOf CollectionView_ToggleRequested
            _collectionHandlerRegistered = True
        End If
        If Not _logHandlerRegistered Then
            AddHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = True
        End If

        CredentialUiHelper.ApplyDefaultCredentialMode(
            rbUseLoginKey,
            rbUseManualPassword
        )

        UpdateUiState()
        UpdateSummary()

        UpdateCollectorToggleButton()
        UpdateLogFilterButtons()
        ApplyStaticToolTips()
        UpdateFooterVersion()
    End Sub

    ''' <summary>
    ''' Counterpart of Loaded: it removes exactly the handlers that were added and stops a running
    ''' collapse animation, so its timer no longer writes to the grid rows.
    ''' </summary>
    Private Sub RewrapView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If collectionView IsNot Nothing AndAlso _collectionHandlerRegistered Then
            RemoveHandler collectionView.CollectionChanged, AddressOf CollectionView_CollectionChanged
            RemoveHandler collectionView.ToggleRequested, AddressOf CollectionView_ToggleRequested
            _collectionHandlerRegistered = False
        End If
        If _logHandlerRegistered Then
            RemoveHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = False
        End If

        StopCollectorAnimation()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the collection view is missing; every caller checks for that before
    ''' reading counts or items.
    ''' </summary>
    Public ReadOnly Property CollectionSession As CollectionSession
        Get
            Return If(collectionView Is Nothing, Nothing, collectionView.CollectionSession)
        End Get
    End Property
    ''' <summary>
    ''' Adding or removing collected files changes both readiness and the summary line.
    ''' </summary>
    Private Sub CollectionView_CollectionChanged(sender As Object, e As EventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub
    Private Sub CollectionView_ToggleRequested(sender As Object, e As EventArgs)
        ToggleCollectorCollapsed()
    End Sub
    ''' <summary>
    ''' Flips the collector between collapsed and expanded. When the left grid is too small to
    ''' animate, the final layout is applied at once. Otherwise the current row heights are frozen
    ''' as pixels, and a 16 ms timer eases them toward the targets.
    ''' </summary>
    Private Sub ToggleCollectorCollapsed()
        If grdLeftSide Is Nothing OrElse rowCollector Is Nothing OrElse rowLog Is Nothing Then Exit Sub

        Dim collapseCollector As Boolean = Not _isCollectorCollapsed
        Dim totalHeight As Double = grdLeftSide.ActualHeight
        ' Falls back to 12 pixels, the spacer height that ApplyCollectorLayoutInstant sets, when
        ' the spacer row is missing.
        Dim spacerHeight As Double = If(rowCollectorSpacer Is Nothing, 12, Math.Max(0, rowCollectorSpacer.ActualHeight))

        ' Below two collapsed rows plus the spacer there is no room to animate. Example: with a
        ' 12-pixel spacer the threshold is 80 + 12 + 80 = 172, so a 170-pixel grid switches
        ' instantly.
        If totalHeight <= CollectorCollapsedHeight + spacerHeight + CollectorCollapsedHeight Then
            _isCollectorCollapsed = collapseCollector
            ApplyCollectorLayoutInstant()
            UpdateCollectorToggleButton()
            Exit Sub
        End If

        ' Any animation still running is dropped, so two timers never write the rows at once; the
        ' new animation starts from the actual current heights.
        StopCollectorAnimation()

        _collectorStartHeight = Math.Max(0, rowCollector.ActualHeight)
        _logStartHeight = Math.Max(0, rowLog.ActualHeight)

        ' Collapsing gives the log everything except the 80-pixel collector and the spacer.
        ' Example: a 600-pixel grid with a 12-pixel spacer leaves 600 - 12 - 80 = 508 pixels for
        ' the log.
        If collapseCollector Then
            _collectorTargetHeight = CollectorCollapsedHeight
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, totalHeight - spacerHeight - _collectorTargetHeight)
        Else
            Dim availableHeight As Double = Math.Max(0, totalHeight - spacerHeight)

            ' 0.7272… equals 3.2 / (3.2 + 1.2), the collector's share in the star layout applied
            ' after the animation, so the animation ends where the final star sizes put the rows.
            ' Example: with 588 pixels available, the collector gets about 427.6 and the log about
            ' 160.4.
            _collectorTargetHeight = Math.Max(CollectorCollapsedHeight, availableHeight * 0.7272727272727273)
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, availableHeight - _collectorTargetHeight)
        End If

        ' The rows switch to fixed pixels for the animation; ApplyCollectorLayoutInstant restores
        ' star sizing at the end.
        rowCollector.Height = New GridLength(_collectorStartHeight, GridUnitType.Pixel)
        rowLog.Height = New GridLength(_logStartHeight, GridUnitType.Pixel)

        ' The state and the button are flipped before the animation starts, so a second toggle
        ' during the animation works from the new state.
        _isCollectorCollapsed = collapseCollector
        UpdateCollectorToggleButton()

        _collectorAnimationStart = DateTime.Now

        _collectorAnimationTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(16)}
        AddHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
        _collectorAnimationTimer.Start()
    End Sub
    ''' <summary>
    ''' Progress is measured from wall-clock time, not from the number of ticks, so a late tick
    ''' jumps ahead rather than stretching the 220 ms. The easing is cubic ease-out: at 110 ms
    ''' progress is 0.5 and eased is 1 - 0.5³ = 0.875, so the rows move fast at first and slow down
    ''' near the end.
    ''' </summary>
    Private Sub CollectorAnimation_Tick(sender As Object, e As EventArgs)
        Dim elapsed As Double = (DateTime.Now - _collectorAnimationStart).TotalMilliseconds
        Dim progress As Double = Math.Min(1R, Math.Max(0R, elapsed / CollectorAnimationMilliseconds))
        Dim eased As Double = 1R - Math.Pow(1R - progress, 3R)

        rowCollector.Height = New GridLength(Math.Max(0R, _collectorStartHeight + ((_collectorTargetHeight - _collectorStartHeight) * eased)), GridUnitType.Pixel)
        rowLog.Height = New GridLength(Math.Max(0R, _logStartHeight + ((_logTargetHeight - _logStartHeight) * eased)), GridUnitType.Pixel)

        ' At the end the timer is removed and the pixel heights are replaced by the star/pixel
        ' layout, so the rows keep resizing with the window.
        If progress >= 1R Then
            StopCollectorAnimation()
            ApplyCollectorLayoutInstant()
        End If
    End Sub

    ''' <summary>
    ''' Final layouts: collapsed keeps the collector at 80 pixels and gives the log all remaining
    ''' space; expanded splits the space 3.2 to 1.2. The spacer is always reset to 12 pixels.
    ''' </summary>
    Private Sub ApplyCollectorLayoutInstant()
        If rowCollector IsNot Nothing AndAlso rowLog IsNot Nothing Then
            If _isCollectorCollapsed Then
                rowCollector.Height = New GridLength(CollectorCollapsedHeight, GridUnitType.Pixel)
                rowLog.Height = New GridLength(1, GridUnitType.Star)
            Else
                rowCollector.Height = New GridLength(3.2, GridUnitType.Star)
                rowLog.Height = New GridLength(1.2, GridUnitType.Star)
            End If

            If rowCollectorSpacer IsNot Nothing Then
                rowCollectorSpacer.Height = New GridLength(12, GridUnitType.Pixel)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Detaches the handler, stops the timer and drops it. Does nothing when no animation is
    ''' running, so Unloaded and every toggle can call it unconditionally.
    ''' </summary>
    Private Sub StopCollectorAnimation()
        If _collectorAnimationTimer IsNot Nothing Then
            RemoveHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
            _collectorAnimationTimer.Stop()
            _collectorAnimationTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Tells the collection view which state its toggle button should show.
    ''' </summary>
    Private Sub UpdateCollectorToggleButton()
        If collectionView IsNot Nothing Then
            collectionView.SetToggleState(_isCollectorCollapsed)
        End If
    End Sub
    ''' <summary>
    ''' LogAdded may be raised on any thread, so the call is re-run synchronously on the UI thread
    ''' before the list is touched. A Nothing message arrives as an empty line.
    ''' </summary>
    Private Sub OnLogAdded(message As String)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() OnLogAdded(message))
            Exit Sub
        End If

        AddLiveLogLine(If(message, String.Empty), True)
    End Sub

    ''' <summary>
    ''' Batch form used by the worker's progress reports. The lines are copied with ToList before
    ''' being marshalled, and the log scrolls once after the batch rather than after every line.
    ''' </summary>
    Private Sub AddLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Exit Sub

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() AddLogLines(lines.ToList()))
            Exit Sub
        End If

        For Each line As String In lines
            AddLiveLogLine(If(line, String.Empty), False)
        Next

        If Not _showErrorsOnly Then
            ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Appends to the buffer first, then to the visible list, but only in full-log view. Both are
    ''' trimmed from the front to 500 entries; for example, the 501st line removes the first line
    ''' from each.
    ''' </summary>
    Private Sub AddLiveLogLine(line As String, Optional scrollAfterAdd As Boolean = True)
        Dim safeLine As String = If(line, String.Empty)

        _liveLogLines.Add(safeLine)

        While _liveLogLines.Count > MaxLiveLogLines
            _liveLogLines.RemoveAt(0)
        End While

        If _showErrorsOnly Then Exit Sub
        If lstLog Is Nothing Then Exit Sub

        lstLog.Items.Add(safeLine)

        While lstLog.Items.Count > MaxLiveLogLines
            lstLog.Items.RemoveAt(0)
        End While

        If scrollAfterAdd Then
            ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Called at the start of a run. It forgets earlier errors, returns to the full view and
    ''' rebuilds the list from the buffer; the live lines themselves are kept.
    ''' </summary>
    Private Sub BeginOperationLog()
        _operationErrors.Clear()
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Nothing texts are stored as empty strings, which SafeLogText later shows as '-'. The error
    ''' view is redrawn only when it is the one on screen.
    ''' </summary>
    Private Sub RegisterOperationError(
        currentIndex As Integer,
        totalCount As Integer,
        sourcePath As String,
        outputPath As String,
        message As String
    )
        _operationErrors.Add(New OperationErrorInfo() With {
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
    Private Sub btnShowAllLog_Click(sender As Object, e As RoutedEventArgs)
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Switching to the error view with no errors is ignored, matching the disabled button.
    ''' </summary>
    Private Sub btnShowErrorLog_Click(sender As Object, e As RoutedEventArgs)
        If _operationErrors.Count = 0 Then Exit Sub

        _showErrorsOnly = True
        UpdateLogFilterButtons()
        RenderErrorLog()
    End Sub

    ''' <summary>
    ''' The button of the active view is semibold and fully opaque. The error button shows the
    ''' count, for example 'Fehler (3)', and is disabled at zero.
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

    Private Sub RenderLiveLog()
        If lstLog Is Nothing Then Exit Sub

        lstLog.Items.Clear()

        For Each line As String In _liveLogLines
            lstLog.Items.Add(line)
        Next

        ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Each error becomes a header, source, output and message line plus a blank separator; the
    ''' header omits 'von N' when no total was given. The first line is selected and scrolled into
    ''' view, so this view starts at the top rather than at the end.
    ''' </summary>
    Private Sub RenderErrorLog()
        If lstLog Is Nothing Then Exit Sub

        lstLog.Items.Clear()

        For Each err As OperationErrorInfo In _operationErrors
            If err.TotalCount > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {err.CurrentIndex} von {err.TotalCount} ***")
            Else
                lstLog.Items.Add($"*** Fehler bei Eintrag {err.CurrentIndex} ***")
            End If

            lstLog.Items.Add($"Quelle: {SafeLogText(err.SourcePath)}")
            lstLog.Items.Add($"Ausgabe: {SafeLogText(err.OutputPath)}")
            lstLog.Items.Add($"Fehler: {SafeLogText(err.Message)}")
            lstLog.Items.Add(String.Empty)
        Next

        If lstLog.Items.Count > 0 Then
            lstLog.SelectedIndex = 0
            lstLog.ScrollIntoView(lstLog.Items(0))
        End If
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only values are shown as '-'; other values are trimmed.
    ''' </summary>
    Private Shared Function SafeLogText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If

        Return value.Trim()
    End Function
    ''' <summary>
    ''' Scrolls immediately and again at Loaded and ApplicationIdle priority. Right after Items.Add,
    ''' the new row's container and the scroll extent may not exist yet, so the later passes catch
    ''' up once layout has run.
    ''' </summary>
    Private Sub ScrollLogToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then
            Exit Sub
        End If

        ForceLogScrollToEnd()

        lstLog.Dispatcher.BeginInvoke(
            System.Windows.Threading.DispatcherPriority.Loaded,
            New Action(
                Sub()
                    ForceLogScrollToEnd()
                End Sub)
        )

        lstLog.Dispatcher.BeginInvoke(
            System.Windows.Threading.DispatcherPriority.ApplicationIdle,
            New Action(
                Sub()
                    ForceLogScrollToEnd()
                End Sub)
        )
    End Sub
    ''' <summary>
    ''' Tries several routes to reach the last item: selecting it, ScrollIntoView followed by a
    ''' forced layout, BringIntoView on the generated container when there is one, and finally the
    ''' ScrollViewer returned by FindVisualChild. Each call also leaves the last line selected.
    ''' </summary>
    Private Sub ForceLogScrollToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then
            Exit Sub
        End If

        Dim lastItem As Object = lstLog.Items(lstLog.Items.Count - 1)

        lstLog.SelectedItem = lastItem
        lstLog.ScrollIntoView(lastItem)
        lstLog.UpdateLayout()

        Dim container As ListBoxItem =
            TryCast(lstLog.ItemContainerGenerator.ContainerFromItem(lastItem), ListBoxItem)

        If container IsNot Nothing Then
            container.BringIntoView()
        End If

        Dim viewer As ScrollViewer = FindVisualChild(Of ScrollViewer)(lstLog)

        If viewer IsNot Nothing Then
            viewer.ScrollToBottom()
            viewer.ScrollToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Clears both the live buffer and the error list, so the error button drops to 'Fehler (0)'
    ''' and is disabled.
    ''' </summary>
    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        _liveLogLines.Clear()
        _operationErrors.Clear()
        _showErrorsOnly = False

        If lstLog IsNot Nothing Then
            lstLog.Items.Clear()
        End If

        UpdateLogFilterButtons()
    End Sub

    ''' <summary>
    ''' Only a confirmed dialog changes the folder. The new text feeds readiness and the summary,
    ''' and the choice is logged.
    ''' </summary>
    Private Sub btnBrowseOutputFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFolderDialog() With {
            .Title = "Ausgabeordner für aktualisierte HCF-Dateien auswählen"
        }

        If dlg.ShowDialog() = True Then
            txtOutputFolder.Text = dlg.FolderName
            UpdateUiState()
            UpdateSummary()
            LogService.Add($"Ausgabeordner gesetzt: {dlg.FolderName}")
        End If
    End Sub


    ''' <summary>
    ''' The same refresh is provided with three signatures so it can be attached to routed, text and
    ''' selection events alike.
    ''' </summary>
    Private Sub InputChanged(sender As Object, e As RoutedEventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub InputChangedText(sender As Object, e As TextChangedEventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub InputChangedSelection(sender As Object, e As SelectionChangedEventArgs)

        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub ResetProgressDisplay()
        _progressDisplay.Reset(
            "Verarbeitung läuft ...",
            "Bitte warten ...",
            "Bereit"
        )
    End Sub

    Private Sub ShowProgressDisplay(headerText As String, detailText As String, totalCount As Integer)
        _progressDisplay.Show(headerText, detailText, totalCount, Nothing)
    End Sub

    Private Sub UpdateProgressDisplay(headerText As String, detailText As String, currentValue As Integer, totalCount As Integer)
        _progressDisplay.Update(headerText, detailText, currentValue, totalCount, Nothing)
    End Sub

    Private Sub CompleteProgressDisplay(headerText As String, detailText As String, success As Boolean)
        _progressDisplay.Complete(headerText, detailText, success, Nothing)
    End Sub

    ''' <summary>
    ''' Partial success reuses the success completion, then recolors the border, header and progress
    ''' bar with the BrushOperationWarning resource. These assignments come after Complete, so they
    ''' are the last colors set; FindResource throws if the key is missing.
    ''' </summary>
    Private Sub CompletePartialProgressDisplay(headerText As String, detailText As String)
        _progressDisplay.Complete(headerText, detailText, True, Nothing)

        Dim warningBrush = TryCast(FindResource("BrushOperationWarning"), Brush)

        If warningBrush IsNot Nothing Then
            If bdProgressPanel IsNot Nothing Then
                bdProgressPanel.BorderBrush = warningBrush
            End If

            If txtProgressHeader IsNot Nothing Then
                txtProgressHeader.Foreground = warningBrush
            End If

            If prgProcessing IsNot Nothing Then
                prgProcessing.Foreground = warningBrush
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the rich tooltips once per Loaded. The texts describe behavior implemented elsewhere
    ''' in this view, such as fast versus maximum mode and deleting originals only after the new
    ''' file is verified.
    ''' </summary>
    Private Sub ApplyStaticToolTips()
        SetHeimdallToolTip(
            btnShowAllLog,
            "Alle Protokolleinträge",
            "Zeigt alle Meldungen des aktuellen Protokolls an."
        )

        SetHeimdallToolTip(
            btnShowErrorLog,
            "Fehler anzeigen",
            "Zeigt nur die während des aktuellen Vorgangs erfassten Fehler an."
        )

        SetHeimdallToolTip(
            btnClearLog,
            "Protokoll leeren",
            "Entfernt alle aktuell angezeigten Protokolleinträge und Fehlerhinweise."
        )

        SetHeimdallToolTip(
            rbUseLoginKey,
            "Profil-Standardpasswort verwenden",
            "Verwendet das im Profil hinterlegte Standard-Dateipasswort. Wenn eine HCF-Datei einen Profil-Schlüssel erwartet, verwendet Heimdall den zur aktiven Sitzung gehörenden Schlüssel."
        )

        SetHeimdallToolTip(
            rbUseManualPassword,
            "Passwort manuell eingeben",
            "Verwendet das eingegebene Passwort als aktuellen Schutz für passwortgeschützte HCF-Dateien."
        )

        SetHeimdallToolTip(
            txtPassword,
            "Aktuelles Passwort",
            "Passwort, mit dem die ausgewählten HCF-Dateien momentan geschützt sind. Es wird nur bei manueller Passworteingabe verwendet."
        )

        SetHeimdallToolTip(
            txtCurrentPasswordVisible,
            "Aktuelles Passwort anzeigen",
            "Zeigt das aktuelle Passwort bei Bedarf lesbar an."
        )

        SetHeimdallToolTip(
            btnToggleCurrentPassword,
            "Aktuelles Passwort anzeigen oder verbergen",
            "Schaltet die Klartextanzeige des aktuellen Passworts um."
        )

        SetHeimdallToolTip(
            txtNewPassword,
            "Neues Passwort",
            "Legt das Passwort fest, mit dem die ausgewählten HCF-Dateien nach dem Schlüsselwechsel geschützt werden."
        )

        SetHeimdallToolTip(
            txtNewPasswordVisible,
            "Neues Passwort anzeigen",
            "Zeigt das neue Passwort bei Bedarf lesbar an."
        )

        SetHeimdallToolTip(
            btnToggleNewPassword,
            "Neues Passwort anzeigen oder verbergen",
            "Schaltet die Klartextanzeige für das neue Passwort um."
        )

        SetHeimdallToolTip(
            btnGenerateNewPassword,
            "Passwortgenerator öffnen",
            "Öffnet den vollständigen Heimdall-Generator. Automatisch einfügen befüllt das neue Passwort und seine Wiederholung."
        )

        SetHeimdallToolTip(
            txtNewPasswordRepeat,
            "Neues Passwort wiederholen",
            "Wiederholt das neue Passwort und verhindert einen unbeabsichtigten Schlüsselwechsel mit einem Tippfehler."
        )

        SetHeimdallToolTip(
            txtNewPasswordRepeatVisible,
            "Passwortwiederholung anzeigen",
            "Zeigt die Wiederholung des neuen Passworts bei Bedarf lesbar an."
        )

        SetHeimdallToolTip(
            btnToggleNewPasswordRepeat,
            "Passwortwiederholung anzeigen oder verbergen",
            "Schaltet die Klartextanzeige für die Wiederholung des neuen Passworts um."
        )

        SetHeimdallToolTip(
            rbFastMode,
            "Schnellmodus",
            "Argon2id wird einmal für den Vorgang abgeleitet und für die neu geschriebenen HCF-Dateien wiederverwendet. Das ist bei vielen Dateien deutlich schneller."
        )

        SetHeimdallToolTip(
            rbSecureMode,
            "Maximalmodus",
            "Argon2id wird für jede HCF-Datei neu abgeleitet. Dadurch erhält jede Datei eine eigene Schlüsselableitung, benötigt aber mehr Zeit."
        )

        SetHeimdallToolTip(
            rbRewrapInPlace,
            "Originaldateien aktualisieren",
            "Aktualisiert die ausgewählten HCF-Dateien direkt. Nach erfolgreicher Prüfung ersetzt die neue Fassung die jeweilige Originaldatei."
        )

        SetHeimdallToolTip(
            rbRewrapToOutputFolder,
            "In Ausgabeordner speichern",
            "Erstellt die aktualisierten HCF-Dateien in einem separaten Ausgabeordner und lässt die Originaldateien bestehen."
        )

        SetHeimdallToolTip(
            txtOutputFolder,
            "Ausgabeordner",
            "Legt den Ordner fest, in dem die aktualisierten HCF-Dateien gespeichert werden."
        )

        SetHeimdallToolTip(
            btnBrowseOutputFolder,
            "Ausgabeordner auswählen",
            "Öffnet die Ordnerauswahl für die aktualisierten HCF-Dateien."
        )

        SetHeimdallToolTip(
            chkDeleteOriginalSource,
            "Original-HCF löschen",
            "Löscht die ursprüngliche HCF-Datei erst, nachdem die aktualisierte Datei erfolgreich erstellt und geprüft wurde. Diese Option ist nur bei Ausgabe in einen separaten Ordner verfügbar."
        )

        SetHeimdallToolTip(
            expDeleteOptions,
            "Erweiterte Löschoptionen",
            "Öffnet zusätzliche Einstellungen für das Überschreiben der Original-HCF vor dem Löschen."
        )

        SetHeimdallToolTip(
            chkSecureOverwrite,
            "Sicher überschreiben",
            "Überschreibt die Original-HCF vor dem Löschen. Bei SSDs kann wegen Wear-Leveling und interner Speicherverwaltung keine vollständige physische Löschung garantiert werden."
        )

        SetHeimdallToolTip(
            cmbOverwritePasses,
            "Überschreibdurchgänge",
            "Legt fest, wie oft die Original-HCF vor dem Löschen mit Zufallsdaten überschrieben wird. Mehr Durchgänge erhöhen den Zeitaufwand."
        )

        SetHeimdallToolTip(
            btnStartRewrap,
            "Schlüsselwechsel starten",
            "Ändert den Schutz der ausgewählten HCF-Dateien auf das neue Passwort und prüft die aktualisierte Datei vor dem Abschluss."
        )
    End Sub
    ''' <summary>
    ''' Missing styles fall back to default TextBlock styling, because TryFindResource returns
    ''' Nothing for an unknown key. ShowOnDisabled keeps the tips visible on disabled controls, such
    ''' as the start button before all inputs are complete.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Exit Sub

        Dim content As New StackPanel()

        Dim titleText As New TextBlock() With {
            .Text = title
        }

        Dim bodyText As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0)
        }

        titleText.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyText.Style = TryCast(TryFindResource("TooltipText"), Style)

        content.Children.Add(titleText)
        content.Children.Add(bodyText)

        element.ToolTip = New ToolTip With {
            .Content = content
        }

        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' GetEntryAssembly can return Nothing, so the executing assembly is the fallback. Without a
    ''' version, only the product name is shown.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Exit Sub

        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()

        If assembly Is Nothing Then
            assembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim version As Version = assembly.GetName().Version

        txtFooterVersion.Text = If(
            version Is Nothing,
            "Heimdall",
            $"Heimdall V{FormatDisplayVersion(version)}"
        )
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim parts As New List(Of Integer) From {
            version.Major,
            version.Minor
        }

        If version.Build > 0 OrElse version.Revision > 0 Then
            parts.Add(Math.Max(0, version.Build))
        End If

        If version.Revision > 0 Then
            parts.Add(version.Revision)
        End If

        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Uses the singular form only for exactly one file; 0 gives '0 Dateien'.
    ''' </summary>
    Private Shared Function FormatFileCount(count As Integer) As String
        Return If(count = 1, "1 Datei", $"{count} Dateien")
    End Function
    ''' <summary>
    ''' Order matters. Password and output-mode states are set first, then the delete options that
    ''' depend on the output mode, and finally the start zone reads the resulting check states.
    ''' </summary>
    Private Sub UpdateUiState()
        UpdatePasswordState()
        UpdateOutputModeState()
        UpdateSecureOverwriteState()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Readiness simply means GetStartMissingReason returned an empty string; the zone style,
    ''' status text, badge and start button all follow that one value. FindResource throws if any
    ''' named resource is missing.
    ''' </summary>
    Private Sub UpdateStartZoneState()
        If bdStartZone Is Nothing Then Exit Sub

        Dim missingReason As String = GetStartMissingReason()
        Dim ready As Boolean = String.IsNullOrWhiteSpace(missingReason)

        bdStartZone.Style = TryCast(
            FindResource(
                If(ready, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")
            ),
            Style
        )

        If txtStartZoneStatus IsNot Nothing Then
            txtStartZoneStatus.Text = If(
                ready,
                "Bereit für den Schlüsselwechsel",
                missingReason
            )
        End If

        If txtStartZoneBadge IsNot Nothing Then
            txtStartZoneBadge.Text = If(
                ready,
                "BEREIT",
                "OFFEN"
            )

            txtStartZoneBadge.Foreground = TryCast(
                FindResource(
                    If(ready, "BrushTextPrimary", "BrushTextSecondary")
                ),
                Brush
            )
        End If

        If btnStartRewrap IsNot Nothing Then
            btnStartRewrap.IsEnabled = ready
        End If
    End Sub

    ''' <summary>
    ''' Returns the first missing input in a fixed order: files, the current credential, the new
    ''' password, its repeat, whether the two match, and an output folder when that mode is chosen.
    ''' An empty string means ready. btnStartRewrap_Click calls this again, so readiness is
    ''' rechecked at click time.
    ''' </summary>
    Private Function GetStartMissingReason() As String
        Dim fileCount As Integer = 0

        If CollectionSession IsNot Nothing Then
            fileCount = CollectionSession.ItemCount
        End If

        If fileCount <= 0 Then
            Return "Bitte zuerst HCF-Dateien hinzufügen."
        End If

        If rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            If Not SessionManager.IsLoggedIn Then
                Return "Bitte zuerst ein Profil anmelden."
            End If

            ' The session key is only checked for presence, so the copy is zeroed in Finally,
            ' including on the early Return inside Try.
            Dim loginKey() As Byte = Nothing

            Try
                loginKey = SessionManager.GetCurrentKeyCopy()

                If loginKey Is Nothing OrElse loginKey.Length = 0 Then
                    Return "Das Profil stellt keinen verwendbaren Sitzungsschlüssel bereit."
                End If
            Finally
                HeimdallCrypto.SecureZero(loginKey)
            End Try
        Else
            If String.IsNullOrWhiteSpace(If(txtPassword Is Nothing, String.Empty, txtPassword.Password)) Then
                Return "Bitte das aktuelle Passwort eingeben."
            End If
        End If

        Dim newPassword As String =
        If(txtNewPassword Is Nothing, String.Empty, txtNewPassword.Password)

        Dim repeatPassword As String =
        If(txtNewPasswordRepeat Is Nothing, String.Empty, txtNewPasswordRepeat.Password)

        If String.IsNullOrWhiteSpace(newPassword) Then
            Return "Bitte ein neues Passwort eingeben."
        End If

        If String.IsNullOrWhiteSpace(repeatPassword) Then
            Return "Bitte das neue Passwort wiederholen."
        End If

        ' The comparison is ordinal: 'Passwort' and 'passwort' count as different, and whitespace
        ' counts too.
        If Not String.Equals(newPassword, repeatPassword, StringComparison.Ordinal) Then
            Return "Neues Passwort und Wiederholung stimmen nicht überein."
        End If

        If rbRewrapToOutputFolder IsNot Nothing AndAlso rbRewrapToOutputFolder.IsChecked.GetValueOrDefault(False) Then
            If String.IsNullOrWhiteSpace(If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())) Then
                Return "Bitte einen Ausgabeordner wählen."
            End If
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' After the shared helper has set up the current-password box, its visible twin and toggle
    ''' follow that box's enabled state. A disabled field is forced back to hidden mode, which also
    ''' clears the plain TextBox.
    ''' </summary>
    Private Sub UpdatePasswordState()
        If txtPassword Is Nothing Then Exit Sub

        CredentialUiHelper.UpdatePasswordState(
            rbUseLoginKey,
            rbUseManualPassword,
            txtPassword,
            txtPasswordLabel
        )

        If txtCurrentPasswordVisible IsNot Nothing Then
            txtCurrentPasswordVisible.IsEnabled = txtPassword.IsEnabled
        End If

        If btnToggleCurrentPassword IsNot Nothing Then
            btnToggleCurrentPassword.IsEnabled = txtPassword.IsEnabled
        End If

        If Not txtPassword.IsEnabled AndAlso _showCurrentPassword Then
            _showCurrentPassword = False
            SetFieldVisibility(txtPassword, txtCurrentPasswordVisible, btnToggleCurrentPassword, False, False)
        End If
    End Sub

    ''' <summary>
    ''' The output-folder controls are shown and enabled only when writing to a separate folder.
    ''' In-place mode hides them but keeps the typed text.
    ''' </summary>
    Private Sub UpdateOutputModeState()
        Dim copyToOutputFolder As Boolean =
            rbRewrapToOutputFolder IsNot Nothing AndAlso
            rbRewrapToOutputFolder.IsChecked.GetValueOrDefault(False)

        If txtOutputFolderLabel IsNot Nothing Then
            txtOutputFolderLabel.Visibility =
                If(copyToOutputFolder, Visibility.Visible, Visibility.Collapsed)
        End If

        If gridOutputFolder IsNot Nothing Then
            gridOutputFolder.Visibility =
                If(copyToOutputFolder, Visibility.Visible, Visibility.Collapsed)
        End If

        If txtOutputFolder IsNot Nothing Then
            txtOutputFolder.IsEnabled = copyToOutputFolder
        End If

        If btnBrowseOutputFolder IsNot Nothing Then
            btnBrowseOutputFolder.IsEnabled = copyToOutputFolder
        End If
    End Sub

    ''' <summary>
    ''' Chain of dependent options: choosing an output folder enables delete-original, delete
    ''' enables the secure-overwrite box, and a checked secure overwrite enables the pass count.
    ''' Leaving output-folder mode unchecks delete and collapses the options expander, so no
    ''' deletion can be requested for in-place updates.
    ''' </summary>
    Private Sub UpdateSecureOverwriteState()
        Dim usesOutputFolder As Boolean =
            rbRewrapToOutputFolder IsNot Nothing AndAlso
            rbRewrapToOutputFolder.IsChecked.GetValueOrDefault(False)

        If chkDeleteOriginalSource Is Nothing Then Exit Sub

        chkDeleteOriginalSource.IsEnabled = usesOutputFolder
        chkDeleteOriginalSource.Opacity = If(usesOutputFolder, 1.0, 0.72)

        If Not usesOutputFolder Then
            chkDeleteOriginalSource.IsChecked = False
        End If

        Dim deleteEnabled As Boolean =
        usesOutputFolder AndAlso
        chkDeleteOriginalSource.IsChecked.GetValueOrDefault(False)

        If expDeleteOptions IsNot Nothing Then
            expDeleteOptions.Visibility = If(
            deleteEnabled,
            Visibility.Visible,
            Visibility.Collapsed
        )

            If Not deleteEnabled Then
                expDeleteOptions.IsExpanded = False
            End If
        End If

        If chkSecureOverwrite IsNot Nothing Then
            chkSecureOverwrite.IsEnabled = deleteEnabled
            chkSecureOverwrite.Opacity = If(deleteEnabled, 1.0, 0.5)
        End If

        Dim secureEnabled As Boolean =
            deleteEnabled AndAlso
            chkSecureOverwrite IsNot Nothing AndAlso
            chkSecureOverwrite.IsChecked.GetValueOrDefault(False)

        If txtOverwritePassesLabel IsNot Nothing Then
            txtOverwritePassesLabel.Opacity = If(secureEnabled, 1.0, 0.5)
        End If

        If cmbOverwritePasses IsNot Nothing Then
            cmbOverwritePasses.IsEnabled = secureEnabled
            cmbOverwritePasses.Opacity = If(secureEnabled, 1.0, 0.5)
        End If
    End Sub

    ''' <summary>
    ''' Counts all collection items and their total size, not only the .hcf files the run will
    ''' process. The key-mode and output lines follow the radio buttons and the trimmed folder text.
    ''' </summary>
    Private Sub UpdateSummary()
        If txtSummaryFiles Is Nothing OrElse txtSummaryKeyMode Is Nothing OrElse txtSummaryOutput Is Nothing Then
            Exit Sub
        End If

        Dim fileCount As Integer = 0
        Dim totalSizeBytes As Long = 0

        If CollectionSession IsNot Nothing Then
            fileCount = CollectionSession.ItemCount
            totalSizeBytes = CollectionSession.TotalSizeBytes
        End If

        Dim fileCountText As String =
        If(fileCount = 1, "1 Eintrag", $"{fileCount} Einträge")

        txtSummaryFiles.Text = $"Quellen: {fileCountText} | Gesamtgröße: {FileSizeHelper.FormatSize(totalSizeBytes)}"
        Dim useLoginKey As Boolean =
            rbUseLoginKey IsNot Nothing AndAlso
            rbUseLoginKey.IsChecked.GetValueOrDefault(False)

        txtSummaryKeyMode.Text = If(
            useLoginKey,
            "Aktueller Schutz: Profil-Standardpasswort",
            "Aktueller Schutz: Manuell eingegebenes Passwort"
        )

        Dim copyToOutputFolder As Boolean =
            rbRewrapToOutputFolder IsNot Nothing AndAlso
            rbRewrapToOutputFolder.IsChecked.GetValueOrDefault(False)

        Dim outputFolderText As String =
            If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())

        If copyToOutputFolder Then
            If String.IsNullOrWhiteSpace(outputFolderText) Then
                txtSummaryOutput.Text = "Ausgabe: Kein Ausgabeordner gewählt"
            Else
                txtSummaryOutput.Text = $"Ausgabe: Neue HCF-Dateien in {outputFolderText}"
            End If
        Else
            txtSummaryOutput.Text = "Ausgabe: HCF-Dateien werden direkt aktualisiert"
        End If
    End Sub

    ''' <summary>
    ''' Builds the rewrap list from file items with a non-blank path and a .hcf extension in any
    ''' letter case. Paths differing only in case are merged, and the first spelling is kept.
    ''' Example: 'C:\x\A.HCF' and 'c:\x\a.hcf' become one entry, and 'b.txt' is dropped.
    ''' </summary>
    Private Function GetSourceFilesFromCollection() As List(Of String)
        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then
            Return New List(Of String)()
        End If

        Return (From x In CollectionSession.Items
                Where x IsNot Nothing AndAlso
                  x.ItemType = CollectionItemType.File AndAlso
                  Not String.IsNullOrWhiteSpace(x.SourcePath)
                Select x.SourcePath).
           Where(Function(p) String.Equals(Path.GetExtension(p), ".hcf", StringComparison.OrdinalIgnoreCase)).
           Distinct(StringComparer.OrdinalIgnoreCase).
           ToList()
    End Function
    ''' <summary>
    ''' Returns two results through ByRef. In login mode, loginOldKey gets a copy of the session key
    ''' and currentPasswordBytes the profile's default file password (or Nothing if that is empty),
    ''' and the function returns Nothing. In manual mode the typed password is returned and encoded
    ''' as UTF-8 bytes, and loginOldKey is left untouched. The caller owns both arrays and zeroes
    ''' them.
    ''' </summary>
    Private Function GetCurrentPasswordOrPrepareLoginKey(ByRef loginOldKey() As Byte,
                                                         ByRef currentPasswordBytes() As Byte) As String

        If rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            If Not SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Es ist kein Profil angemeldet.")
            End If

            loginOldKey = SessionManager.GetCurrentKeyCopy()

            If loginOldKey Is Nothing OrElse loginOldKey.Length = 0 Then
                Throw New InvalidOperationException("Sitzungsschlüssel konnte nicht gelesen werden.")
            End If

            currentPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()

            If currentPasswordBytes Is Nothing OrElse currentPasswordBytes.Length = 0 Then
                ' An empty array is zeroed and dropped, so later checks only need to test for
                ' Nothing; files that need a password then fail one by one.
                HeimdallCrypto.SecureZero(currentPasswordBytes)
                currentPasswordBytes = Nothing
            End If

            Return Nothing
        End If

        Dim currentPassword As String = If(txtPassword Is Nothing, String.Empty, txtPassword.Password)

        If String.IsNullOrWhiteSpace(currentPassword) Then
            Throw New InvalidOperationException("Bitte das aktuelle Passwort eingeben.")
        End If

        currentPasswordBytes = Encoding.UTF8.GetBytes(currentPassword)
        Return currentPassword
    End Function
    ''' <summary>
    ''' Rechecks at run time what GetStartMissingReason reports, but throws, so the click handler's
    ''' outer Catch aborts the run. A blank repeat fails the ordinal comparison.
    ''' </summary>
    Private Function GetNewPasswordOrThrow() As String
        Dim newPassword As String = If(txtNewPassword Is Nothing, String.Empty, txtNewPassword.Password)
        Dim repeatPassword As String = If(txtNewPasswordRepeat Is Nothing, String.Empty, txtNewPasswordRepeat.Password)

        If String.IsNullOrWhiteSpace(newPassword) Then
            Throw New InvalidOperationException("Bitte ein neues Passwort eingeben.")
        End If

        If Not String.Equals(newPassword, repeatPassword, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Das neue Passwort und die Wiederholung stimmen nicht überein.")
        End If

        Return newPassword
    End Function
    ''' <summary>
    ''' A missing fast-mode radio button means maximum mode.
    ''' </summary>
    Private Function ShouldUseFastMode() As Boolean
        Return If(rbFastMode IsNot Nothing,
              rbFastMode.IsChecked.GetValueOrDefault(False),
              False)
    End Function
    Private Function GetProtectionModeLogText(useFastMode As Boolean) As String
        If useFastMode Then
            Return "Schnellmodus (1x Argon2id für alle neu geschriebenen Dateien)"
        End If

        Return "Maximalmodus (neuer Argon2id-Key pro Datei)"
    End Function
    ''' <summary>
    ''' Derives a fresh key, with new KDF parameters and salt, for the new password; a result that
    ''' is not exactly 32 bytes aborts. The returned key and the salt in kdfInfo are clones, so
    ''' callers can zero them without touching derivationResult. A blank KdfName is recorded as
    ''' 'Argon2id'.
    ''' </summary>
    Private Function BuildNewWorkingKey(newPassword As String,
                                    ByRef kdfInfo As HeimdallCrypto.KdfHeaderInfo) As Byte()

        If String.IsNullOrWhiteSpace(newPassword) Then
            Throw New InvalidOperationException("Bitte ein neues Passwort eingeben.")
        End If

        Dim derivationResult As KeyDerivationResult = KeyDerivationService.CreateDerivedKey(newPassword)

        If derivationResult Is Nothing OrElse derivationResult.Key Is Nothing OrElse derivationResult.Key.Length <> 32 Then
            Throw New InvalidOperationException("Neuer Schlüssel konnte nicht korrekt abgeleitet werden.")
        End If

        kdfInfo = New HeimdallCrypto.KdfHeaderInfo With {
        .KdfName = If(
            String.IsNullOrWhiteSpace(derivationResult.KdfName),
            "Argon2id",
            derivationResult.KdfName
        ),
        .MemoryKiB = derivationResult.MemoryKiB,
        .Iterations = derivationResult.Iterations,
        .Parallelism = derivationResult.Parallelism,
        .Salt = If(derivationResult.Salt Is Nothing, Nothing, DirectCast(derivationResult.Salt.Clone(), Byte()))
    }

        Return DirectCast(derivationResult.Key.Clone(), Byte())
    End Function
    ''' <summary>
    ''' Fast mode gives each file its own copy. RewrapSingleFile zeroes newKdfInfo.Salt in its
    ''' Finally; without this copy, that would wipe the shared salt before the next file is written.
    ''' </summary>
    Private Function CloneKdfHeaderInfo(source As HeimdallCrypto.KdfHeaderInfo) As HeimdallCrypto.KdfHeaderInfo

        If source Is Nothing Then Return Nothing

        Return New HeimdallCrypto.KdfHeaderInfo With {
        .KdfName = source.KdfName,
        .MemoryKiB = source.MemoryKiB,
        .Iterations = source.Iterations,
        .Parallelism = source.Parallelism,
        .Salt = If(source.Salt Is Nothing, Nothing, DirectCast(source.Salt.Clone(), Byte()))
    }
    End Function
    ''' <summary>
    ''' Display-only target used in log lines before a file is processed. It does not touch the
    ''' disk, so it shows the plain file name in the output folder rather than any numbered name
    ''' GetTargetPath may choose later. Without a folder it falls back to the bare file name.
    ''' </summary>
    Private Function GetPlannedOutputDisplayPath(sourceFile As String,
                                             writeToOutputFolder As Boolean,
                                             outputFolderText As String) As String

        If String.IsNullOrWhiteSpace(sourceFile) Then
            Return "-"
        End If

        If writeToOutputFolder Then
            If String.IsNullOrWhiteSpace(outputFolderText) Then
                Return Path.GetFileName(sourceFile)
            End If

            Return Path.Combine(outputFolderText, Path.GetFileName(sourceFile))
        End If

        Return sourceFile
    End Function

    ''' <summary>
    ''' Returns '-' for missing paths and for any exception while reading the length, so a bad entry
    ''' never breaks the log line.
    ''' </summary>
    Private Function GetFileSizeTextSafe(filePath As String) As String
        Try
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                Return "-"
            End If

            Return FileSizeHelper.FormatSize(New FileInfo(filePath).Length)
        Catch
            Return "-"
        End Try
    End Function
    ''' <summary>
    ''' Key for reading one file, plus the log text saying whether that key was newly derived,
    ''' reused or not needed.
    ''' </summary>
    Private NotInheritable Class RewrapKeyBuildResult
        Public Property Key As Byte()
        Public Property KdfText As String
    End Class
    ''' <summary>
    ''' One message from the worker to the UI callback. Lines go to the log and StatusText to the
    ''' status bar. The progress fields update the bar only when TotalCount is positive, and the
    ''' Error fields are read only when ErrorMessage is non-blank.
    ''' </summary>
    Private NotInheritable Class RewrapWorkProgress
        Public Property Lines As List(Of String)

        Public Property StatusText As String

        Public Property HeaderText As String
        Public Property DetailText As String
        Public Property CurrentValue As Integer
        Public Property TotalCount As Integer

        Public Property ErrorCurrentIndex As Integer
        Public Property ErrorTotalCount As Integer
        Public Property ErrorSourcePath As String
        Public Property ErrorOutputPath As String
        Public Property ErrorMessage As String
    End Class

    ''' <summary>
    ''' Outcome of one file: the final path, plus the read and write KDF texts for the log.
    ''' </summary>
    Private NotInheritable Class RewrapSingleResult
        Public Property TargetPath As String
        Public Property ReadKdfText As String
        Public Property WriteKdfText As String
    End Class

    ''' <summary>
    ''' Old keys derived during one run, identified by the KDF parameters and salt they came from.
    ''' Each entry holds its own copies, which SecureZeroOldKeyCache zeroes.
    ''' </summary>
    Private NotInheritable Class RewrapOldKeyCacheEntry
        Public Property Key As Byte()
        Public Property KdfSalt As Byte()
        Public Property KdfMemoryKiB As Integer
        Public Property KdfIterations As Integer
        Public Property KdfParallelism As Integer
    End Class
    ''' <summary>
    ''' Chooses the old key from the file header. LoginKey files get a clone of the 32-byte session
    ''' key. DirectPasswordArgon2id files need password bytes and valid KDF parameters; a cache hit
    ''' returns a clone of the cached key, otherwise the key is derived and a clone is cached. Any
    ''' other mode throws. Example: ten files sharing one salt and parameter set cost one
    ''' derivation.
    ''' </summary>
    Private Function BuildOldWorkingKeyForFileCachedWithStatus(
    header As HeimdallCrypto.HeaderInfo,
    loginOldKey() As Byte,
    currentPassword As String,
    currentPasswordBytes() As Byte,
    oldKeyCache As List(Of RewrapOldKeyCacheEntry)
) As RewrapKeyBuildResult

        If header Is Nothing Then
            Throw New InvalidOperationException("Header konnte nicht gelesen werden.")
        End If

        If header.KeyMode = HeimdallCrypto.KeySourceMode.LoginKey Then
            If loginOldKey Is Nothing OrElse loginOldKey.Length <> 32 Then
                Throw New InvalidOperationException("Diese Datei erwartet den Profil-Schlüssel.")
            End If

            Return New RewrapKeyBuildResult() With {
            .Key = DirectCast(loginOldKey.Clone(), Byte()),
            .KdfText = OperationLogHelper.KdfNotNeededLoginKey()
        }
        End If

        If header.KeyMode = HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            If currentPasswordBytes Is Nothing OrElse currentPasswordBytes.Length = 0 Then
                Throw New InvalidOperationException("Diese Datei erwartet ein Passwort. Im Profil ist kein Standard-Dateipasswort verfügbar.")
            End If

            ValidateOldKdfHeader(header)

            ' The cache is searched before deriving. A hit returns a clone, so the caller can zero
            ' the result without damaging the cached key.
            If oldKeyCache IsNot Nothing Then
                For Each cached In oldKeyCache
                    If OldKeyCacheMatchesHeader(cached, header) Then
                        Return New RewrapKeyBuildResult() With {
                        .Key = DirectCast(cached.Key.Clone(), Byte()),
                        .KdfText = OperationLogHelper.KdfReused()
                    }
                    End If
                Next
            End If

            Dim derivedKey() As Byte =
            KeyDerivationService.DeriveKey(
                currentPasswordBytes,
                header.KdfSalt,
                header.KdfMemoryKiB,
                header.KdfIterations,
                header.KdfParallelism
            )

            ' The cache stores its own copies of key and salt, because RewrapSingleFile zeroes the
            ' returned key once the file is done.
            If oldKeyCache IsNot Nothing Then
                oldKeyCache.Add(New RewrapOldKeyCacheEntry() With {
                .Key = DirectCast(derivedKey.Clone(), Byte()),
                .KdfSalt = DirectCast(header.KdfSalt.Clone(), Byte()),
                .KdfMemoryKiB = header.KdfMemoryKiB,
                .KdfIterations = header.KdfIterations,
                .KdfParallelism = header.KdfParallelism
            })
            End If

            Return New RewrapKeyBuildResult() With {
            .Key = derivedKey,
            .KdfText = OperationLogHelper.KdfNew()
        }
        End If

        Throw New InvalidOperationException("Unbekannter Schlüsselmodus im Dateikopf.")
    End Function


    ''' <summary>
    ''' Rejects salts shorter than 16 bytes and non-positive memory, iteration or parallelism values
    ''' before they reach DeriveKey, so a damaged header fails with a clear message.
    ''' </summary>
    Private Sub ValidateOldKdfHeader(header As HeimdallCrypto.HeaderInfo)
        If header.KdfSalt Is Nothing OrElse header.KdfSalt.Length < 16 Then
            Throw New InvalidOperationException("KDF-Salt im Header ist ungültig.")
        End If

        If header.KdfMemoryKiB <= 0 OrElse
       header.KdfIterations <= 0 OrElse
       header.KdfParallelism <= 0 Then
            Throw New InvalidOperationException("KDF-Parameter im Header sind ungültig.")
        End If
    End Sub

    ''' <summary>
    ''' A hit needs a 32-byte cached key and equal memory, iterations, parallelism, salt length and
    ''' salt bytes; the salt bytes are compared with FixedTimeEquals.
    ''' </summary>
    Private Function OldKeyCacheMatchesHeader(
    cached As RewrapOldKeyCacheEntry,
    header As HeimdallCrypto.HeaderInfo
) As Boolean
        If cached Is Nothing OrElse header Is Nothing Then Return False
        If cached.Key Is Nothing OrElse cached.Key.Length <> 32 Then Return False
        If cached.KdfMemoryKiB <> header.KdfMemoryKiB Then Return False
        If cached.KdfIterations <> header.KdfIterations Then Return False
        If cached.KdfParallelism <> header.KdfParallelism Then Return False
        If cached.KdfSalt Is Nothing OrElse header.KdfSalt Is Nothing Then Return False
        If cached.KdfSalt.Length <> header.KdfSalt.Length Then Return False

        Return CryptographicOperations.FixedTimeEquals(
        DirectCast(cached.KdfSalt, Byte()),
        DirectCast(header.KdfSalt, Byte())
    )
    End Function

    ''' <summary>
    ''' Zeroes and drops every cached key and salt, then empties the list. It is called from the
    ''' worker's Finally, so it also runs when the loop throws.
    ''' </summary>
    Private Sub SecureZeroOldKeyCache(oldKeyCache As List(Of RewrapOldKeyCacheEntry))
        If oldKeyCache Is Nothing Then Exit Sub

        For Each item In oldKeyCache
            If item IsNot Nothing Then
                HeimdallCrypto.SecureZero(item.Key)
                HeimdallCrypto.SecureZero(item.KdfSalt)

                item.Key = Nothing
                item.KdfSalt = Nothing
            End If
        Next

        oldKeyCache.Clear()
    End Sub
    ''' <summary>
    ''' Rewraps one file in four steps. It checks the source, reads the header and builds the old
    ''' key, and writes the rewrapped envelope to a temp file beside the target. It then validates
    ''' the temp file with the new key and moves it onto the target, so the original is replaced
    ''' only after validation succeeds. Any failure throws; the caller records it and continues with
    ''' the next file.
    ''' </summary>
    Private Function RewrapSingleFile(
    sourceFile As String,
    loginOldKey() As Byte,
    currentPassword As String,
    currentPasswordBytes() As Byte,
    newPassword As String,
    useFastMode As Boolean,
    sharedNewKey() As Byte,
    sharedNewKdfInfo As HeimdallCrypto.KdfHeaderInfo,
    oldKeyCache As List(Of RewrapOldKeyCacheEntry),
    writeToOutputFolder As Boolean,
    outputFolderText As String,
    currentIndex As Integer
) As RewrapSingleResult

        If String.IsNullOrWhiteSpace(sourceFile) Then
            Throw New InvalidOperationException("Ungültiger Dateipfad.")
        End If

        If Not File.Exists(sourceFile) Then
            Throw New FileNotFoundException("Quelldatei nicht gefunden.", sourceFile)
        End If

        If Not String.Equals(Path.GetExtension(sourceFile), ".hcf", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Für den Schlüsselwechsel sind nur HCF-Dateien erlaubt.")
        End If

        ' In-place mode returns the source path itself; output mode creates the folder and picks a
        ' free name.
        Dim targetPath As String = GetTargetPath(sourceFile, writeToOutputFolder, outputFolderText)
        Dim targetDirectory As String = Path.GetDirectoryName(targetPath)

        If String.IsNullOrWhiteSpace(targetDirectory) Then
            Throw New InvalidOperationException("Zielordner konnte nicht bestimmt werden.")
        End If

        Directory.CreateDirectory(targetDirectory)

        ' The temp name sits in the target directory, for example '.a.hcf.rewrap.<32 hex
        ' digits>.tmp', so the final move stays inside one directory. The GUID keeps temp names
        ' from colliding.
        Dim tempPath As String = Path.Combine(
        targetDirectory,
        $".{Path.GetFileName(targetPath)}.rewrap.{Guid.NewGuid():N}.tmp"
        )

        Dim oldWorkingKey() As Byte = Nothing
        Dim newWorkingKey() As Byte = Nothing
        Dim newKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim keyBuildResult As RewrapKeyBuildResult = Nothing

        Try
            ' Opened for reading with FileShare.Read and a 1 MiB buffer. The header is peeked from
            ' this stream, and the same stream is then passed to RewrapEnvelopeFromStream.
            Using sourceStream As New FileStream(
            sourceFile,
            FileMode.Open,
            FileAccess.Read,
            FileShare.Read,
            1024 * 1024,
            FileOptions.SequentialScan
        )

                Dim header As HeimdallCrypto.HeaderInfo =
                HeimdallCrypto.PeekHeaderFromStream(sourceStream)

                keyBuildResult =
                BuildOldWorkingKeyForFileCachedWithStatus(
                    header,
                    loginOldKey,
                    currentPassword,
                    currentPasswordBytes,
                    oldKeyCache
                )

                ' This array is always a fresh clone or a fresh derivation, so zeroing it in
                ' Finally affects neither the session key copy nor the cache.
                oldWorkingKey = keyBuildResult.Key

                ' Fast mode uses the shared 32-byte key and a cloned header info; maximum mode
                ' derives a new key and salt for every file.
                If useFastMode Then
                    If sharedNewKey Is Nothing OrElse sharedNewKey.Length <> 32 Then
                        Throw New InvalidOperationException("Schlüssel für den Schnellmodus fehlt oder ist ungültig.")
                    End If

                    newWorkingKey = sharedNewKey
                    newKdfInfo = CloneKdfHeaderInfo(sharedNewKdfInfo)
                Else
                    newWorkingKey = BuildNewWorkingKey(newPassword, newKdfInfo)
                End If

                ' CreateNew fails rather than overwriting if the temp name already exists.
                Using outputStream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                1024 * 1024,
                FileOptions.SequentialScan
            )

                    HeimdallCrypto.RewrapEnvelopeFromStream(
                    sourceStream,
                    outputStream,
                    oldWorkingKey,
                    newWorkingKey,
                    newKdfInfo
                )

                    ' After the envelope has been processed the stream must be at its end; extra
                    ' bytes after the HCF structure make the file fail.
                    If sourceStream.Position <> sourceStream.Length Then
                        Throw New InvalidDataException("Unerwartete Zusatzdaten hinter der HCF-Datenstruktur.")
                    End If

                    ' Flush(True) writes the data through to disk before validation reads the file
                    ' back and before the move.
                    outputStream.Flush(True)
                End Using
            End Using

            ' The temp file is validated with the new key alone. A Nothing result or a failed
            ' validation throws and leaves the source untouched.
            Dim validationResult =
            HeimdallCrypto.ValidateFile(
                tempPath,
                newWorkingKey,
                False
            )

            If validationResult Is Nothing OrElse Not validationResult.IsSuccess Then
                Throw New CryptographicException(If(
                validationResult Is Nothing,
                "Nachprüfung der aktualisierten HCF-Datei ist fehlgeschlagen.",
                validationResult.Message
            ))
            End If

            ' Output mode moves to a path that did not exist when it was chosen; in-place mode
            ' replaces the source in one overwriting move.
            If writeToOutputFolder Then
                File.Move(tempPath, targetPath)
            Else
                File.Move(tempPath, sourceFile, True)
            End If

            Return New RewrapSingleResult() With {
            .TargetPath = targetPath,
            .ReadKdfText = keyBuildResult.KdfText,
            .WriteKdfText = GetWriteKdfLogText(useFastMode, currentIndex)
        }

        Finally
            ' Removes the temp file when anything failed before the move. Errors while deleting
            ' are swallowed, so they cannot replace the original exception.
            Try
                If File.Exists(tempPath) Then
                    File.Delete(tempPath)
                End If
            Catch
            End Try

            HeimdallCrypto.SecureZero(oldWorkingKey)

            ' In fast mode newWorkingKey is the shared key, which later files still need; the
            ' click handler zeroes it after the run. The per-file KDF info is always a copy, so
            ' its salt can be zeroed here.
            If Not useFastMode Then
                HeimdallCrypto.SecureZero(newWorkingKey)
            End If

            If newKdfInfo IsNot Nothing Then
                HeimdallCrypto.SecureZero(newKdfInfo.Salt)
            End If
        End Try
    End Function

    ''' <summary>
    ''' In fast mode the key is derived once before the loop, so the first file is logged as 'neu
    ''' abgeleitet' and every later one as 'wiederverwendet'. Maximum mode derives a key for every
    ''' file.
    ''' </summary>
    Private Function GetWriteKdfLogText(useFastMode As Boolean,
                                    currentIndex As Integer) As String

        If useFastMode Then
            If currentIndex <= 1 Then
                Return "neu abgeleitet"
            End If

            Return "wiederverwendet"
        End If

        Return "neu abgeleitet"
    End Function

    ''' <summary>
    ''' Checks write access before any file is processed: it creates the folder if needed, writes
    ''' one byte to a uniquely named test file and deletes that file again. Access and I/O errors
    ''' become an InvalidOperationException carrying the full folder path, which the click handler
    ''' shows as the abort reason.
    ''' </summary>
    Private Shared Sub EnsureOutputFolderWritable(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Der Ausgabeordner ist ungültig.")
        End If

        Dim normalized As String = Path.GetFullPath(folderPath)
        Dim testPath As String = Path.Combine(
            normalized,
            $".heimdall_write_test_{Guid.NewGuid():N}.tmp"
        )

        Try
            If Not Directory.Exists(normalized) Then
                Directory.CreateDirectory(normalized)
            End If

            Using fs As New FileStream(testPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                fs.WriteByte(0)
            End Using
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException(
                $"Keine Schreibberechtigung für den Ausgabeordner:{Environment.NewLine}{normalized}",
                ex
            )
        Catch ex As IOException
            Throw New InvalidOperationException(
                $"Der Ausgabeordner kann nicht beschrieben werden:{Environment.NewLine}{normalized}{Environment.NewLine}{ex.Message}",
                ex
            )
        Finally
            Try
                If File.Exists(testPath) Then
                    File.Delete(testPath)
                End If
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Output mode always ensures the folder exists and never overwrites an existing file; a taken
    ''' name is replaced by a numbered one.
    ''' </summary>
    Private Function GetTargetPath(sourceFile As String,
                               writeToOutputFolder As Boolean,
                               outputFolderText As String) As String
        If Not writeToOutputFolder Then
            Return sourceFile
        End If

        If String.IsNullOrWhiteSpace(outputFolderText) Then
            Throw New InvalidOperationException("Bitte einen Ausgabeordner wählen.")
        End If

        Directory.CreateDirectory(outputFolderText)

        Dim targetPath As String = Path.Combine(outputFolderText, Path.GetFileName(sourceFile))
        Return EnsureUniqueFilePath(targetPath)
    End Function
    ''' <summary>
    ''' Appends _1, _2 and so on before the extension until the name is free. Example: with 'a.hcf'
    ''' and 'a_1.hcf' already present, the result is 'a_2.hcf'.
    ''' </summary>
    Private Function EnsureUniqueFilePath(targetPath As String) As String
        If Not File.Exists(targetPath) Then Return targetPath

        Dim directoryPath As String = Path.GetDirectoryName(targetPath)
        Dim fileName As String = Path.GetFileNameWithoutExtension(targetPath)
        Dim extension As String = Path.GetExtension(targetPath)
        Dim counter As Integer = 1

        Do
            Dim candidate As String = Path.Combine(directoryPath, $"{fileName}_{counter}{extension}")
            If Not File.Exists(candidate) Then Return candidate
            counter += 1
        Loop
    End Function

    ''' <summary>
    ''' Reads the pass count from a ComboBoxItem's content or from the selected item's text; with
    ''' nothing selected it returns 1.
    ''' </summary>
    Private Function GetOverwritePassCount() As Integer
        If cmbOverwritePasses Is Nothing OrElse cmbOverwritePasses.SelectedItem Is Nothing Then
            Return 1
        End If

        Dim item As ComboBoxItem = TryCast(cmbOverwritePasses.SelectedItem, ComboBoxItem)

        If item IsNot Nothing Then
            Return ParseOverwritePassCount(Convert.ToString(item.Content))
        End If

        Return ParseOverwritePassCount(cmbOverwritePasses.SelectedItem.ToString())
    End Function

    ''' <summary>
    ''' Keeps only the digit characters and parses them; any text without a positive number gives 1.
    ''' Example: '3 Durchgänge' gives 3, and '0' gives 1.
    ''' </summary>
    Private Function ParseOverwritePassCount(value As String) As Integer
        If String.IsNullOrWhiteSpace(value) Then
            Return 1
        End If

        Dim digits As String = New String(value.Where(Function(c) Char.IsDigit(c)).ToArray())
        Dim parsed As Integer

        If Integer.TryParse(digits, parsed) AndAlso parsed > 0 Then
            Return parsed
        End If

        Return 1
    End Function
    ''' <summary>
    ''' Secure mode overwrites the file and then deletes it; plain mode only deletes it. Both do
    ''' nothing for a missing file.
    ''' </summary>
    Private Sub DeleteSourceFile(filePath As String, secureOverwrite As Boolean, overwritePasses As Integer)
        If secureOverwrite Then
            SecureOverwriteFile(filePath, overwritePasses)
        Else
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each pass, writes random bytes over the file's whole length and flushes to disk.
    ''' Afterwards it truncates the file to zero and deletes it. Example: a 20000-byte file is
    ''' written as 8192 + 8192 + 3616 bytes per pass; an empty file gets no writes.
    ''' </summary>
    Private Sub SecureOverwriteFile(filePath As String, passes As Integer)
        If Not File.Exists(filePath) Then Exit Sub

        If passes <= 0 Then passes = 1

        Dim length As Long = New FileInfo(filePath).Length
        Dim buffer(8192 - 1) As Byte

        Try
            Using rng = RandomNumberGenerator.Create()
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Write, FileShare.None)
                    For pass As Integer = 1 To passes
                        fs.Position = 0
                        Dim remaining As Long = length

                        While remaining > 0
                            Dim chunk As Integer = CInt(Math.Min(buffer.Length, remaining))
                            rng.GetBytes(buffer)
                            fs.Write(buffer, 0, chunk)
                            remaining -= chunk
                        End While

                        fs.Flush(True)
                    Next

                    ' The file is cut to zero length before the deletion below.
                    fs.SetLength(0)
                End Using
            End Using
        Finally
            ' The last random block stays in the buffer after the passes, so the buffer is zeroed
            ' even if writing fails.
            HeimdallCrypto.SecureZero(buffer)
        End Try

        File.Delete(filePath)
    End Sub
    ''' <summary>
    ''' Runs the whole rewrap. On the UI thread it checks the inputs, opens the critical-operation
    ''' scope, resolves the old credential, the new password and, in fast mode, the shared new key,
    ''' and checks the output folder. The file loop runs inside Task.Run, where per-file exceptions
    ''' are caught and reported so the loop continues; setup errors reach the outer Catch and abort
    ''' the run. The outer Finally zeroes all secrets and restores the UI.
    ''' </summary>
    Private Async Sub btnStartRewrap_Click(sender As Object, e As RoutedEventArgs)

        ' The flag is set at once, so a second click during the run returns here.
        If _operationRunning Then Exit Sub

        _operationRunning = True

        If btnGenerateNewPassword IsNot Nothing Then
            btnGenerateNewPassword.IsEnabled = False
        End If
        Dim vaultMutationScope As IDisposable = Nothing
        Dim oldWorkingKey() As Byte = Nothing
        Dim currentPassword As String = Nothing
        Dim currentPasswordBytes() As Byte = Nothing
        Dim newPassword As String = Nothing
        Dim useFastMode As Boolean = False
        Dim sharedNewKey() As Byte = Nothing
        Dim sharedNewKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing

        Try
            txtStatus.Text = "Prüfe Eingaben ..."

            ' Inputs may have changed since the button was enabled, so readiness is checked again.
            ' On failure the reason is shown and the handler leaves; Finally still runs and
            ' restores the controls.
            Dim missingReason As String = GetStartMissingReason()

            If Not String.IsNullOrWhiteSpace(missingReason) Then
                txtStatus.Text = missingReason
                UpdateStartZoneState()
                Exit Sub
            End If

            ' The scope is taken only after the checks pass, and the innermost Finally disposes
            ' it, including when the run aborts.
            vaultMutationScope = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.Rewrap)
            BeginOperationLog()
            btnStartRewrap.IsEnabled = False

            Dim sourceFiles As List(Of String) = GetSourceFilesFromCollection()

            If sourceFiles Is Nothing OrElse sourceFiles.Count = 0 Then
                Throw New InvalidOperationException("Es sind keine HCF-Dateien für den Schlüsselwechsel vorhanden.")
            End If

            ' In login mode, oldWorkingKey receives the session key copy and is passed to every
            ' file as loginOldKey.
            currentPassword = GetCurrentPasswordOrPrepareLoginKey(
                oldWorkingKey,
                currentPasswordBytes
            )
            newPassword = GetNewPasswordOrThrow()
            useFastMode = ShouldUseFastMode()

            ' Fast mode derives the new key once here; each file reuses it with its own copy of
            ' sharedNewKdfInfo.
            If useFastMode Then
                sharedNewKey = BuildNewWorkingKey(
                newPassword,
                sharedNewKdfInfo
            )
            End If

            Dim writeToOutputFolder As Boolean =
                rbRewrapToOutputFolder IsNot Nothing AndAlso
                rbRewrapToOutputFolder.IsChecked.GetValueOrDefault(False)

            Dim outputFolderText As String =
                If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())

            If writeToOutputFolder AndAlso String.IsNullOrWhiteSpace(outputFolderText) Then
                Throw New InvalidOperationException("Bitte einen Ausgabeordner wählen.")
            End If

            ' Fails before any file is touched when the folder cannot be written.
            If writeToOutputFolder Then
                EnsureOutputFolderWritable(outputFolderText)
            End If

            ' Deletion and secure overwrite take effect only in output-folder mode, matching
            ' UpdateSecureOverwriteState.
            Dim deleteOriginalSource As Boolean =
                If(writeToOutputFolder AndAlso chkDeleteOriginalSource IsNot Nothing,
                   chkDeleteOriginalSource.IsChecked.GetValueOrDefault(False),
                   False)

            Dim secureOverwriteEnabled As Boolean =
                If(deleteOriginalSource AndAlso chkSecureOverwrite IsNot Nothing,
                   chkSecureOverwrite.IsChecked.GetValueOrDefault(False),
                   False)

            ' Read even when secure overwrite is off; only DeleteSourceFile uses it.
            Dim overwritePassCount As Integer =
                GetOverwritePassCount()

            Dim sourceCount As Integer = sourceFiles.Count
            Dim successCount As Integer = 0
            Dim errorCount As Integer = 0

            txtStatus.Text = $"Starte Schlüsselwechsel für {FormatFileCount(sourceCount)} ..."

            LogService.Add($"Schlüsselwechsel gestartet. Dateien: {sourceCount}")
            LogService.Add($"Zielschutz: {GetProtectionModeLogText(useFastMode)}")

            ' Starts the bar at zero; for a single file, a 'being processed' text replaces the
            ' count.
            ShowProgressDisplay(
                "Schlüsselwechsel läuft ...",
                If(
                    sourceCount <= 1,
                    "1 Datei wird verarbeitet ...",
                    $"0 von {sourceCount} Dateien verarbeitet"
                ),
                sourceCount
            )

            ' The Progress(Of T) is created on the UI thread, so its callback runs there and the
            ' worker can report freely. Each report adds log lines, registers an error when
            ' ErrorMessage is set, and updates the status text. When TotalCount is positive it
            ' also updates the bar, filling in default header and detail texts.
            Dim sourceUi As IProgress(Of RewrapWorkProgress) =
                New Progress(Of RewrapWorkProgress)(
                    Sub(info)
                        If info Is Nothing Then Exit Sub

                        If info.Lines IsNot Nothing Then
                            AddLogLines(info.Lines)
                        End If

                        If Not String.IsNullOrWhiteSpace(info.ErrorMessage) Then
                            RegisterOperationError(
                                info.ErrorCurrentIndex,
                                info.ErrorTotalCount,
                                info.ErrorSourcePath,
                                info.ErrorOutputPath,
                                info.ErrorMessage
                            )
                        End If

                        If Not String.IsNullOrWhiteSpace(info.StatusText) AndAlso txtStatus IsNot Nothing Then
                            txtStatus.Text = info.StatusText
                        End If

                        If info.TotalCount > 0 Then
                            UpdateProgressDisplay(
                                If(String.IsNullOrWhiteSpace(info.HeaderText), "Schlüsselwechsel läuft ...", info.HeaderText),
                                If(
                                    String.IsNullOrWhiteSpace(info.DetailText),
                                    $"{info.CurrentValue} von {info.TotalCount} Dateien verarbeitet",
                                    info.DetailText
                                ),
                                info.CurrentValue,
                                info.TotalCount
                            )
                        End If
                    End Sub
                )

            ' The worker changes successCount and errorCount; they are read only after the Await.
            Await Task.Run(
                Sub()
                    ' oldKeyCache lives only for this run, so a key derived for one salt and
                    ' parameter set is reused by later files that share them.
                    Dim currentIndex As Integer = 0
                    Dim oldKeyCache As New List(Of RewrapOldKeyCacheEntry)()

                    Try
                        For Each sourceFile In sourceFiles
                            currentIndex += 1

                            Dim targetDisplayPath As String =
                                GetPlannedOutputDisplayPath(
                                    sourceFile,
                                    writeToOutputFolder,
                                    outputFolderText
                                )

                            Dim sourceFileSizeText As String =
                                GetFileSizeTextSafe(sourceFile)

                            Dim sourceFileName As String =
                                If(
                                    String.IsNullOrWhiteSpace(sourceFile),
                                    "Datei",
                                    Path.GetFileName(sourceFile)
                                )

                            ' Start report for each file: the bar shows the files finished before
                            ' this one, for example 2 when file 3 of 10 starts.
                            sourceUi.Report(
                                New RewrapWorkProgress() With {
                                    .Lines = OperationLogHelper.BuildEntryLines(
                                        currentIndex,
                                        sourceCount,
                                        targetDisplayPath,
                                        sourceFileSizeText,
                                        "-",
                                        OperationLogHelper.StatusStarted(),
                                        False
                                    ),
                                    .StatusText = $"[{currentIndex}/{sourceCount}] Starte Schlüsselwechsel: {sourceFileName}",
                                    .HeaderText = "Schlüsselwechsel läuft ...",
                                    .DetailText = If(
                                        sourceCount <= 1,
                                        $"Datei wird verarbeitet: {sourceFileName}",
                                        $"{currentIndex - 1} von {sourceCount} Dateien verarbeitet"
                                    ),
                                    .CurrentValue = Math.Max(0, currentIndex - 1),
                                    .TotalCount = sourceCount
                                }
                            )

                            Try
                                ' Checked again because a file can vanish between collection and
                                ' processing; the failure is then reported for this file only.
                                If String.IsNullOrWhiteSpace(sourceFile) Then
                                    Throw New InvalidOperationException("Ungültiger Dateieintrag.")
                                End If

                                If Not File.Exists(sourceFile) Then
                                    Throw New FileNotFoundException("Quelldatei nicht gefunden.", sourceFile)
                                End If

                                Dim result =
                                    Me.RewrapSingleFile(
                                        sourceFile,
                                        oldWorkingKey,
                                        currentPassword,
                                        currentPasswordBytes,
                                        newPassword,
                                        useFastMode,
                                        sharedNewKey,
                                        sharedNewKdfInfo,
                                        oldKeyCache,
                                        writeToOutputFolder,
                                        outputFolderText,
                                        currentIndex
                                    )

                                ' Originals are deleted only after RewrapSingleFile has returned,
                                ' that is after validation and the move, and never when the target
                                ' is the source path itself.
                                If deleteOriginalSource Then
                                    If Not String.Equals(sourceFile, result.TargetPath, StringComparison.OrdinalIgnoreCase) Then
                                        Me.DeleteSourceFile(
                                            sourceFile,
                                            secureOverwriteEnabled,
                                            overwritePassCount
                                        )
                                    End If
                                End If

                                successCount += 1

                                Dim kdfText As String =
                                    $"Lesen: {result.ReadKdfText} / Schreiben: {result.WriteKdfText}"

                                ' The success report advances the bar to currentIndex and logs
                                ' whether the old and new keys were derived, reused or not needed.
                                sourceUi.Report(
                                    New RewrapWorkProgress() With {
                                        .Lines = OperationLogHelper.BuildEntryUpdateLines(
                                            kdfText,
                                            OperationLogHelper.StatusOk(),
                                            True
                                        ),
                                        .StatusText = $"[{currentIndex}/{sourceCount}] Schlüsselwechsel abgeschlossen: {sourceFileName}",
                                        .HeaderText = "Schlüsselwechsel läuft ...",
                                        .DetailText = If(
                                            sourceCount <= 1,
                                            $"Datei verarbeitet: {sourceFileName}",
                                            $"{currentIndex} von {sourceCount} Dateien verarbeitet"
                                        ),
                                        .CurrentValue = currentIndex,
                                        .TotalCount = sourceCount
                                    }
                                )

                            Catch ex As Exception
                                ' Any exception for a single file counts as one error and is
                                ' reported with its index, source, planned output and message; the
                                ' loop then moves on.
                                errorCount += 1

                                sourceUi.Report(
                                    New RewrapWorkProgress() With {
                                        .Lines = OperationLogHelper.BuildEntryUpdateLines(
                                            "-",
                                            OperationLogHelper.StatusError(ex.Message),
                                            True
                                        ),
                                        .StatusText = $"[{currentIndex}/{sourceCount}] Fehler bei: {sourceFileName}",
                                        .HeaderText = "Schlüsselwechsel läuft ...",
                                        .DetailText = If(
                                            sourceCount <= 1,
                                            $"Fehler bei Datei: {sourceFileName}",
                                            $"{currentIndex} von {sourceCount} Dateien verarbeitet"
                                        ),
                                        .CurrentValue = currentIndex,
                                        .TotalCount = sourceCount,
                                        .ErrorCurrentIndex = currentIndex,
                                        .ErrorTotalCount = sourceCount,
                                        .ErrorSourcePath = sourceFile,
                                        .ErrorOutputPath = targetDisplayPath,
                                        .ErrorMessage = ex.Message
                                    }
                                )
                            End Try
                        Next
                    Finally
                        ' Runs even if reporting throws, so cached old keys never outlive the
                        ' worker.
                        Me.SecureZeroOldKeyCache(oldKeyCache)
                    End Try
                End Sub
            )

            LogService.Add("--------------------------------------------------")
            LogService.Add("Schlüsselwechsel abgeschlossen.")
            LogService.Add($"Erfolgreich: {successCount}")
            LogService.Add($"Fehler: {errorCount}")
            LogService.Add($"Gesamt: {successCount + errorCount}")

            ' Three outcomes: everything succeeded, nothing succeeded, or a mix, which uses the
            ' warning-colored partial display. An empty source list cannot reach this point
            ' because it throws earlier.
            If errorCount = 0 Then
                txtStatus.Text = $"Schlüsselwechsel abgeschlossen. {FormatFileCount(successCount)} erfolgreich verarbeitet."

                CompleteProgressDisplay(
                    "Schlüsselwechsel abgeschlossen",
                    $"{FormatFileCount(successCount)} erfolgreich verarbeitet",
                    True
                )

            ElseIf successCount = 0 Then
                txtStatus.Text = $"Schlüsselwechsel fehlgeschlagen. {FormatFileCount(errorCount)} konnten nicht verarbeitet werden."

                CompleteProgressDisplay(
                    "Schlüsselwechsel fehlgeschlagen",
                    $"Keine Datei konnte verarbeitet werden. Fehler: {errorCount}",
                    False
                )

            Else
                txtStatus.Text =
                    $"Schlüsselwechsel teilweise abgeschlossen. Erfolgreich: {successCount}, Fehler: {errorCount}"

                CompletePartialProgressDisplay(
                    "Schlüsselwechsel teilweise abgeschlossen",
                    $"Erfolgreich: {successCount} | Fehler: {errorCount}"
                )
            End If

        Catch ex As Exception
            ' Setup failures end the whole run, and their message goes to the status text, the
            ' progress display and the log.
            txtStatus.Text = ex.Message
            CompleteProgressDisplay("Schlüsselwechsel abgebrochen", ex.Message, False)
            LogService.Add($"FEHLER: {ex.Message}")

        Finally
            Try
                ' Secrets from setup are zeroed whether the run finished, aborted or left early;
                ' the shared salt is zeroed through the KDF info that holds it.
                HeimdallCrypto.SecureZero(oldWorkingKey)
                HeimdallCrypto.SecureZero(currentPasswordBytes)
                HeimdallCrypto.SecureZero(sharedNewKey)

                If sharedNewKdfInfo IsNot Nothing Then
                    HeimdallCrypto.SecureZero(sharedNewKdfInfo.Salt)
                End If

                ' The controls are re-enabled first; UpdateUiState then sets the start button from
                ' the current readiness again.
                btnStartRewrap.IsEnabled = True
                If btnGenerateNewPassword IsNot Nothing Then
                    btnGenerateNewPassword.IsEnabled = True
                End If
                UpdateUiState()
                UpdateSummary()
            Finally
                ' Runs even if restoring the controls throws, so the view never stays locked in
                ' the running state and the critical scope is always released.
                _operationRunning = False

                If vaultMutationScope IsNot Nothing Then
                    vaultMutationScope.Dispose()
                End If
            End Try
        End Try
    End Sub

End Class
