' Implements the encryption screen as a WPF user control: it reads options from its controls,
' condenses them into one readiness message, and then encrypts the files gathered by the
' collection view, either as one output file per source or as entries appended to a single archive
' stream. Input handlers funnel into UpdateUiState and UpdateSummary, which recompute control
' visibility, tooltips, the summary lines and the start zone together. btnStartEncryption_Click
' captures all options on the UI thread, derives the shared key up front in fast mode, runs the
' file loop in Task.Run and reports each step back through synchronous Dispatcher.Invoke calls. A
' capped in-memory log buffer and a list of per-file errors feed one list box that switches
' between a full view and an errors-only view. Collection and log event handlers are attached on
' Loaded and detached on Unloaded, guarded by flags.
Imports System
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports Microsoft.Win32
Imports System.IO

Partial Public Class EncryptView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set for the whole run of btnStartEncryption_Click and checked there and by the password
    ''' generator handlers, so a second run or a password swap cannot start while files are being
    ''' processed.
    ''' </summary>
    Private _operationRunning As Boolean
    ''' <summary>
    ''' Remembers which help button opened the help slider so EncryptHelpSlider_Closed can give
    ''' keyboard focus back to it; TryCast leaves it Nothing when the sender is not a Button.
    ''' </summary>
    Private _lastHelpButton As Button
    ''' <summary>
    ''' True while the plain-text TextBox is shown instead of the PasswordBox; while it is set both
    ''' controls carry the password, otherwise the TextBox is cleared.
    ''' </summary>
    Private _passwordVisible As Boolean
    ''' <summary>
    ''' Re-entrancy guard: copying text between the PasswordBox and the visible TextBox raises the
    ''' other control's change event, and this flag stops that event from copying the value back
    ''' again.
    ''' </summary>
    Private _syncingPasswordVisibility As Boolean
    ''' <summary>
    ''' These two flags make Loaded and Unloaded idempotent; WPF can raise Loaded more than once for
    ''' the same instance when it is re-added to the visual tree, and without the flags handlers
    ''' would be attached twice and each event handled twice.
    ''' </summary>
    Private _collectionHandlerRegistered As Boolean = False
    Private _logHandlerRegistered As Boolean = False
    ''' <summary>
    ''' Wraps the four progress controls passed in the constructor; text and value changes go
    ''' through it, while the warning and default brushes are set directly in this class.
    ''' </summary>
    Private _progressDisplay As Helpers.ProgressDisplayHelper
    ''' <summary>
    ''' Logical state of the collector panel; it is flipped at the start of an animation, so it
    ''' already holds the target state while the rows are still moving.
    ''' </summary>
    Private _isCollectorCollapsed As Boolean = False
    ''' <summary>
    ''' At most one animation timer is kept; StopCollectorAnimation detaches and clears it before a
    ''' new toggle starts and when the view unloads.
    ''' </summary>
    Private _collectorAnimationTimer As System.Windows.Threading.DispatcherTimer
    Private _collectorAnimationStart As DateTime
    ''' <summary>
    ''' Start and target pixel heights of the collector and log rows, captured when a toggle begins
    ''' and interpolated on each timer tick.
    ''' </summary>
    Private _collectorStartHeight As Double
    Private _collectorTargetHeight As Double
    Private _logStartHeight As Double
    Private _logTargetHeight As Double
    ''' <summary>
    ''' Pixel height of a collapsed collector row; also used as the lower bound for both rows'
    ''' animation targets.
    ''' </summary>
    Private Const CollectorCollapsedHeight As Double = 80
    ''' <summary>
    ''' Length of the collapse/expand animation; with the 16 ms tick interval set in
    ''' ToggleCollectorCollapsed that is roughly 14 frames.
    ''' </summary>
    Private Const CollectorAnimationMilliseconds As Double = 220
    ''' <summary>
    ''' Cap applied both to the buffered log lines and to the items in lstLog; once exceeded, lines
    ''' are dropped from the front.
    ''' </summary>
    Private Const MaxLiveLogLines As Integer = 500
    ''' <summary>
    ''' Log history kept independently of the list box, so the full view can be rebuilt by
    ''' RenderLiveLog after switching back from the errors-only view.
    ''' </summary>
    Private ReadOnly _liveLogLines As New List(Of String)
    ''' <summary>
    ''' Failures of the current run; cleared by BeginOperationLog at the start of a run and by the
    ''' clear button, and rendered by RenderErrorLog.
    ''' </summary>
    Private ReadOnly _operationErrors As New List(Of OperationErrorInfo)
    Private _showErrorsOnly As Boolean = False
    ''' <summary>
    ''' Source paths seen at the last collection change, compared case-insensitively;
    ''' UpdateArchiveNameSuggestion replaces the set on each change to detect newly added items.
    ''' </summary>
    Private _archiveNameSourcePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' The collection view gets its encryption-input filter in the constructor, before the
        ' control is loaded, so its first display already uses it.
        If collectionView IsNot Nothing Then
            collectionView.FilterMode = DataCollectionView.CollectionFilterMode.EncryptInput
        End If

        ' Created after InitializeComponent because the progress controls passed in are only
        ' assigned by it.
        _progressDisplay = New Helpers.ProgressDisplayHelper(Me.bdProgressPanel, Me.txtProgressHeader, Me.txtProgressDetail, Me.prgProcessing)

    End Sub

    ''' <summary>
    ''' Shared entry point for the help buttons: the argument is a help content file path relative
    ''' to the help source, and the clicked button is stored for focus return.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        EncryptHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub KeyPasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Encrypt/SchluesselUndPasswort.json")
    End Sub

    Private Sub ProtectionModeHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Encrypt/Modus.json")
    End Sub

    Private Sub EncryptionModeHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Encrypt/Verschluesselungsmodus.json")
    End Sub

    Private Sub OutputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Encrypt/Ausgabe.json")
    End Sub

    Private Sub DeleteHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Encrypt/LoeschenUndUeberschreiben.json")
    End Sub

    ''' <summary>
    ''' Puts focus back on the help button that opened the slider, so keyboard users continue where
    ''' they were.
    ''' </summary>
    Private Sub EncryptHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    Private Sub OpenPasswordGenerator_Click(sender As Object, e As RoutedEventArgs)
        ' Ignored during a run so the generator cannot be used to change the password while files
        ' are being encrypted.
        If _operationRunning Then Return
        EncryptPasswordGeneratorSlider.ShowGenerator()
    End Sub

    Private Sub PasswordGenerator_PasswordSelected(sender As Object, e As PasswordSelectedEventArgs)
        If _operationRunning Then Return
        ' Selecting a generated password switches to manual mode first, so the new text in
        ' txtPassword is the password that will actually be used and UpdateUiState enables the
        ' field.
        rbUseManualPassword.IsChecked = True
        txtPassword.Password = e.Password
        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub PasswordGenerator_Closed(sender As Object, e As EventArgs)
        ' Focus goes to whichever password control is currently visible in manual mode; in profile
        ' mode the password fields are disabled, so focus returns to the generator button instead.
        If rbUseManualPassword.IsChecked = True Then
            If _passwordVisible Then
                txtPasswordVisible.Focus()
            Else
                txtPassword.Focus()
            End If
        Else
            btnOpenPasswordGenerator.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Handles changes of the masked PasswordBox: when the plain-text view is open it mirrors the
    ''' value into the TextBox under the sync guard, then runs the common refresh; the refresh also
    ''' runs when the change came from VisiblePassword_TextChanged, which is how edits in the
    ''' visible box reach the readiness check.
    ''' </summary>
    Private Sub PasswordInputChanged(sender As Object, e As RoutedEventArgs)
        If _passwordVisible AndAlso _syncingPasswordVisibility = False Then
            _syncingPasswordVisibility = True
            Try
                txtPasswordVisible.Text = txtPassword.Password
            Finally
                _syncingPasswordVisibility = False
            End Try
        End If

        InputChanged(sender, e)
    End Sub

    Private Sub VisiblePassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Edits in the visible TextBox are written into the PasswordBox, which stays the one
        ' control read by validation and key derivation; the guard keeps PasswordInputChanged from
        ' writing the same value back.
        If _syncingPasswordVisibility OrElse txtPassword Is Nothing Then Return

        _syncingPasswordVisibility = True
        Try
            txtPassword.Password = txtPasswordVisible.Text
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    Private Sub TogglePasswordVisibility_Click(sender As Object, e As RoutedEventArgs)
        SetPasswordVisibility(Not _passwordVisible, True)
    End Sub

    ''' <summary>
    ''' Swaps which of the two password controls is visible. Showing copies the password into the
    ''' TextBox; hiding clears the TextBox so the plain text sits there only while visible. The
    ''' whole swap runs under the sync guard so the Text assignment and Clear do not echo back into
    ''' the PasswordBox. It returns early while any of the three controls is not yet created.
    ''' </summary>
    Private Sub SetPasswordVisibility(showPlainText As Boolean, Optional focusField As Boolean = False)
        If txtPassword Is Nothing OrElse txtPasswordVisible Is Nothing OrElse btnTogglePasswordVisibility Is Nothing Then Return

        _syncingPasswordVisibility = True
        Try
            _passwordVisible = showPlainText

            If showPlainText Then
                txtPasswordVisible.Text = txtPassword.Password
                txtPassword.Visibility = Visibility.Collapsed
                txtPasswordVisible.Visibility = Visibility.Visible
                btnTogglePasswordVisibility.Content = "Verbergen"

                If focusField Then
                    ' Places the caret after the last character so typing continues at the end of
                    ' the shown password.
                    txtPasswordVisible.CaretIndex = txtPasswordVisible.Text.Length
                    txtPasswordVisible.Focus()
                End If
            Else
                txtPasswordVisible.Visibility = Visibility.Collapsed
                txtPassword.Visibility = Visibility.Visible
                ' Clearing here runs under the guard, so VisiblePassword_TextChanged returns early
                ' and the PasswordBox keeps its value.
                txtPasswordVisible.Clear()
                btnTogglePasswordVisibility.Content = "Anzeigen"

                If focusField Then
                    txtPassword.Focus()
                End If
            End If
        Finally
            _syncingPasswordVisibility = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each load: attaches handlers once, applies the default credential choice, builds
    ''' tooltips and then refreshes; the archive name suggestion comes before UpdateUiState so the
    ''' readiness check already sees a suggested name.
    ''' </summary>
    Private Sub EncryptView_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' falls noch nicht registriert, jetzt register (idempotent by flag)
        If collectionView IsNot Nothing AndAlso Not _collectionHandlerRegistered Then
            AddHandler collectionView.CollectionChanged, AddressOf CollectionView_CollectionChanged
            AddHandler collectionView.ToggleRequested, AddressOf CollectionView_ToggleRequested
            _collectionHandlerRegistered = True
        End If

        ' LogService abonnieren
        If Not _logHandlerRegistered Then
            AddHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = True
        End If

        ' Runs on every Loaded, before UpdateUiState and UpdateSummary read the two credential
        ' radio buttons.
        Helpers.CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginKey, rbUseManualPassword)
        ApplyStaticToolTips()
        UpdateFooterVersion()
        UpdateArchiveNameSuggestion()

        ' UI-Status setzen: Passwort nur aktivieren, wenn Mode = Manual
        UpdateUiState()
        UpdateSummary()

        ResetProgressDisplay()
        UpdateCollectorToggleButton()
        UpdateLogFilterButtons()
    End Sub

    ''' <summary>
    ''' Detaches what Loaded attached; LogService.LogAdded is reached through the type rather than
    ''' an instance, and a handler left on such an event would keep this view reachable after it
    ''' leaves the tree.
    ''' </summary>
    Private Sub EncryptView_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Events abmelden in Loaded registriert? Abmelden hier.
        If collectionView IsNot Nothing AndAlso _collectionHandlerRegistered Then
            RemoveHandler collectionView.CollectionChanged, AddressOf CollectionView_CollectionChanged
            RemoveHandler collectionView.ToggleRequested, AddressOf CollectionView_ToggleRequested
            _collectionHandlerRegistered = False
        End If

        If _logHandlerRegistered Then
            RemoveHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = False
        End If

        ' Stops a running collapse animation so its timer does not keep ticking against an
        ' unloaded control.
        StopCollectorAnimation()
    End Sub

    ''' <summary>
    ''' Nothing when the collection view is absent; callers in this class check for Nothing before
    ''' reading items.
    ''' </summary>
    Public ReadOnly Property CollectionSession As CollectionSession
        Get
            Return If(collectionView Is Nothing, Nothing, collectionView.CollectionSession)
        End Get
    End Property

    ''' <summary>
    ''' Reagiert auf Änderungen der Auswahl/Quelle im DataCollectionView.
    ''' Aktuell nur UI-Refresh.
    ''' </summary>
    Private Sub CollectionView_CollectionChanged(sender As Object, e As EventArgs)
        ' Suggestion first, so the readiness check and summary that follow already reflect a name
        ' filled in for newly added files.
        UpdateArchiveNameSuggestion()
        UpdateUiState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' May be raised from any thread; Invoke marshals synchronously to the UI thread and the call
    ''' re-enters this method, where CheckAccess then succeeds.
    ''' </summary>
    Private Sub OnLogAdded(message As String)
        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.Invoke(Sub() OnLogAdded(message))
            Return
        End If

        ' A Nothing message is kept as an empty line rather than skipped, so log spacing is
        ' preserved.
        AddLiveLogLine(If(message, String.Empty), True)
    End Sub

    ''' <summary>
    ''' Appends a batch of lines with one scroll at the end instead of one per line; from a
    ''' background thread the lines are copied to a list inside the marshalled call and added on the
    ''' UI thread.
    ''' </summary>
    Private Sub AddLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Return

        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.Invoke(Sub() AddLogLines(lines.ToList()))
            Return
        End If

        For Each line As String In lines
            AddLiveLogLine(If(line, String.Empty), False)
        Next

        ' In the errors-only view the list box shows errors, so the new lines are only buffered
        ' and no scrolling happens.
        If Not _showErrorsOnly Then
            ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Adds a line to the buffer and, in the full view, to lstLog, trimming both to
    ''' MaxLiveLogLines. Example: with 500 buffered lines, adding one removes the oldest, so the
    ''' count stays at 500.
    ''' </summary>
    Private Sub AddLiveLogLine(line As String, Optional scrollAfterAdd As Boolean = True)
        Dim logLine As String = If(line, String.Empty)
        _liveLogLines.Add(logLine)
        While _liveLogLines.Count > MaxLiveLogLines
            _liveLogLines.RemoveAt(0)
        End While

        ' In the errors-only view the line is buffered but not shown; RenderLiveLog replays it
        ' when the user switches back.
        If _showErrorsOnly Then Return
        If lstLog Is Nothing Then Return

        lstLog.Items.Add(logLine)
        While lstLog.Items.Count > MaxLiveLogLines
            lstLog.Items.RemoveAt(0)
        End While

        If scrollAfterAdd Then ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Prepares the log for a new run: earlier live lines stay visible, the previous run's errors
    ''' are dropped and the view returns to the full log.
    ''' </summary>
    Private Sub BeginOperationLog()
        _operationErrors.Clear()
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    Private Sub RegisterOperationError(currentIndex As Integer, totalCount As Integer, sourcePath As String, outputPath As String, message As String)
        ' Nothing values are stored as empty strings so RenderErrorLog can format them without
        ' checks.
        _operationErrors.Add(New OperationErrorInfo With {
            .CurrentIndex = currentIndex,
            .TotalCount = totalCount,
            .SourcePath = If(sourcePath, String.Empty),
            .OutputPath = If(outputPath, String.Empty),
            .Message = If(message, String.Empty)
        })

        UpdateLogFilterButtons()
        ' When the errors view is open it is rebuilt so the new error appears immediately.
        If _showErrorsOnly Then RenderErrorLog()
    End Sub

    Private Sub btnShowAllLog_Click(sender As Object, e As RoutedEventArgs)
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    Private Sub btnShowErrorLog_Click(sender As Object, e As RoutedEventArgs)
        ' Ignored without errors so the errors-only view is not opened on an empty list; the
        ' button is also disabled then by UpdateLogFilterButtons.
        If _operationErrors.Count = 0 Then Return
        _showErrorsOnly = True
        UpdateLogFilterButtons()
        RenderErrorLog()
    End Sub

    ''' <summary>
    ''' The active filter button is drawn semibold at full opacity. The error button shows the
    ''' count, for example "Fehler (3)", is disabled at zero, and keeps full opacity when active or
    ''' disabled, 0.82 otherwise.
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
    ''' Rebuilds lstLog from the buffer, used after switching views or starting a run.
    ''' </summary>
    Private Sub RenderLiveLog()
        If lstLog Is Nothing Then Return

        lstLog.Items.Clear()
        For Each logLine As String In _liveLogLines
            lstLog.Items.Add(logLine)
        Next
        ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Each error becomes five list items: a header, source, output, message and a blank separator.
    ''' With TotalCount 0 the header leaves out the total. Afterwards the first item is selected and
    ''' scrolled to, so the view opens at the top rather than the end.
    ''' </summary>
    Private Sub RenderErrorLog()
        If lstLog Is Nothing Then Return

        lstLog.Items.Clear()
        For Each errorInfo As OperationErrorInfo In _operationErrors
            If errorInfo.TotalCount > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {errorInfo.CurrentIndex} von {errorInfo.TotalCount} ***")
            Else
                lstLog.Items.Add($"*** Fehler bei Eintrag {errorInfo.CurrentIndex} ***")
            End If
            lstLog.Items.Add($"Quelle: {SafeLogText(errorInfo.SourcePath)}")
            lstLog.Items.Add($"Ausgabe: {SafeLogText(errorInfo.OutputPath)}")
            lstLog.Items.Add($"Fehler: {SafeLogText(errorInfo.Message)}")
            lstLog.Items.Add(String.Empty)
        Next

        If lstLog.Items.Count > 0 Then
            lstLog.SelectedIndex = 0
            lstLog.ScrollIntoView(lstLog.Items(0))
        End If
    End Sub

    ''' <summary>
    ''' Turns blank values into "-" so each error field still prints a visible placeholder.
    ''' </summary>
    Private Shared Function SafeLogText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "-"
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Tries the scroll three times: immediately, after layout at Loaded priority, and at
    ''' ApplicationIdle, because containers for items just added may not exist or be measured yet
    ''' when the first attempt runs.
    ''' </summary>
    Private Sub ScrollLogToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Return

        ForceLogScrollToEnd()
        lstLog.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded,
            New Action(Sub()
                           ForceLogScrollToEnd()
                       End Sub))
        lstLog.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ApplicationIdle,
            New Action(Sub()
                           ForceLogScrollToEnd()
                       End Sub))
    End Sub

    ''' <summary>
    ''' Selects and brings the last item into view; UpdateLayout lets the list box create the item
    ''' container so ContainerFromItem can return it, and the ScrollViewer call covers the case
    ''' where no container is returned.
    ''' </summary>
    Private Sub ForceLogScrollToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Return

        Dim lastItem = lstLog.Items(lstLog.Items.Count - 1)
        lstLog.SelectedItem = lastItem
        lstLog.ScrollIntoView(lastItem)
        lstLog.UpdateLayout()

        Dim container = TryCast(lstLog.ItemContainerGenerator.ContainerFromItem(lastItem), ListBoxItem)
        If container IsNot Nothing Then
            container.BringIntoView()
        End If

        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(lstLog)
        If scrollViewer IsNot Nothing Then
            scrollViewer.ScrollToBottom()
            scrollViewer.ScrollToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Leert die Log-Anzeige (bshcrieb: UI zurücksetzen; Service bleibt bestehen)
    ''' </summary>
    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        ' Clears both the live buffer and the collected errors, so the error count resets too;
        ' messages already recorded by LogService are untouched.
        _liveLogLines.Clear()
        _operationErrors.Clear()
        _showErrorsOnly = False
        If lstLog IsNot Nothing Then
            lstLog.Items.Clear()
        End If
        UpdateLogFilterButtons()
    End Sub

    Private Sub CollectionView_ToggleRequested(sender As Object, e As EventArgs)
        ToggleCollectorCollapsed()
    End Sub

    ''' <summary>
    ''' Starts a collapse or expand animation of the collector row against the log row, or applies
    ''' the final layout at once when the grid is too small. Example: availableHeight 600 and spacer
    ''' 12 give 588 distributable pixels.
    ''' </summary>
    Private Sub ToggleCollectorCollapsed()
        If grdLeftSide Is Nothing OrElse rowCollector Is Nothing OrElse rowLog Is Nothing Then Return

        Dim shouldCollapse As Boolean = Not _isCollectorCollapsed
        Dim availableHeight As Double = grdLeftSide.ActualHeight
        ' Falls back to 12 pixels when the spacer row is absent, matching the height
        ' ApplyCollectorLayoutInstant gives it.
        Dim spacerHeight As Double = If(rowCollectorSpacer Is Nothing, 12.0, Math.Max(0, rowCollectorSpacer.ActualHeight))
        ' Both rows need at least the collapsed height plus the spacer: 80 + 12 + 80 = 172. Before
        ' the first layout ActualHeight is 0, which also lands below this bound.
        Dim minimumAvailableHeight As Double = CollectorCollapsedHeight + spacerHeight + CollectorCollapsedHeight

        ' Bei noch unfertigem Layout Grid-Layout direkt und ohne Animation setzen.
        If availableHeight <= minimumAvailableHeight Then
            _isCollectorCollapsed = shouldCollapse
            ApplyCollectorLayoutInstant()
            UpdateCollectorToggleButton()
            Return
        End If

        StopCollectorAnimation()
        ' Actual heights are captured because the rows use star sizing at rest; the animation
        ' switches them to pixel values for its duration.
        _collectorStartHeight = Math.Max(0, rowCollector.ActualHeight)
        _logStartHeight = Math.Max(0, rowLog.ActualHeight)

        If shouldCollapse Then
            _collectorTargetHeight = CollectorCollapsedHeight
            ' Collapse example: with 600 available and spacer 12, the collector goes to 80 and the
            ' log to max(80, 600 − 12 − 80) = 508.
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, availableHeight - spacerHeight - _collectorTargetHeight)
        Else
            Dim distributableHeight As Double = Math.Max(0, availableHeight - spacerHeight)
            ' Expand example: 588 × 3.2 / 4.4 ≈ 427.6 for the collector and 160.4 for the log; 3.2
            ' : 1.2 is the star ratio ApplyCollectorLayoutInstant restores, so the switch back to
            ' star sizing at the end does not jump.
            _collectorTargetHeight = Math.Max(CollectorCollapsedHeight, distributableHeight * (3.2 / 4.4))
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, distributableHeight - _collectorTargetHeight)
        End If

        ' Pinning the rows to their current pixel heights before the first tick keeps the change
        ' from star to pixel sizing visually seamless.
        rowCollector.Height = New GridLength(_collectorStartHeight, GridUnitType.Pixel)
        rowLog.Height = New GridLength(_logStartHeight, GridUnitType.Pixel)
        _isCollectorCollapsed = shouldCollapse
        UpdateCollectorToggleButton()

        ' Progress is measured from wall-clock time rather than tick count, so late ticks skip
        ' ahead instead of stretching the animation.
        _collectorAnimationStart = DateTime.Now
        _collectorAnimationTimer = New System.Windows.Threading.DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(16)
        }
        AddHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
        _collectorAnimationTimer.Start()
    End Sub

    ''' <summary>
    ''' Maps elapsed time to 0..1 and applies a cubic ease-out. Example: at 110 ms progress is 0.5
    ''' and eased progress is 1 − 0.5³ = 0.875, so 87.5 % of the height change is already done at
    ''' half time.
    ''' </summary>
    Private Sub CollectorAnimation_Tick(sender As Object, e As EventArgs)
        Dim elapsed As TimeSpan = DateTime.Now - _collectorAnimationStart
        Dim progress As Double = Math.Min(1.0, Math.Max(0.0, elapsed.TotalMilliseconds / CollectorAnimationMilliseconds))
        Dim easedProgress As Double = 1 - Math.Pow(1 - progress, 3)
        Dim collectorHeight As Double = _collectorStartHeight + ((_collectorTargetHeight - _collectorStartHeight) * easedProgress)
        Dim logHeight As Double = _logStartHeight + ((_logTargetHeight - _logStartHeight) * easedProgress)

        rowCollector.Height = New GridLength(Math.Max(0, collectorHeight), GridUnitType.Pixel)
        rowLog.Height = New GridLength(Math.Max(0, logHeight), GridUnitType.Pixel)

        ' When finished the timer is stopped and the rows go back to star sizing, so they resize
        ' with the window again.
        If progress >= 1 Then
            StopCollectorAnimation()
            ApplyCollectorLayoutInstant()
        End If
    End Sub

    ''' <summary>
    ''' Final layout: collapsed means a fixed 80-pixel collector with the log filling the rest;
    ''' expanded means a 3.2 : 1.2 star split. The spacer is reset to 12 pixels in both cases.
    ''' </summary>
    Private Sub ApplyCollectorLayoutInstant()
        If rowCollector Is Nothing OrElse rowLog Is Nothing Then Return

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
    End Sub

    ''' <summary>
    ''' Detaches the Tick handler before stopping, so no queued tick reaches CollectorAnimation_Tick
    ''' after the timer is cleared.
    ''' </summary>
    Private Sub StopCollectorAnimation()
        If _collectorAnimationTimer IsNot Nothing Then
            RemoveHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
            _collectorAnimationTimer.Stop()
            _collectorAnimationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Lets the collection view show its toggle in the state matching _isCollectorCollapsed.
    ''' </summary>
    Private Sub UpdateCollectorToggleButton()
        If collectionView Is Nothing Then Return

        collectionView.SetToggleState(_isCollectorCollapsed)

    End Sub

    ''' <summary>
    ''' ShowDialog returns a nullable Boolean; comparing with True treats both cancel and Nothing as
    ''' no selection.
    ''' </summary>
    Private Sub btnBrowseOutputFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFolderDialog() With {
            .Title = "Ausgabeordner auswählen"
        }

        If dialog.ShowDialog() = True Then
            txtOutputFolder.Text = dialog.FolderName
            UpdateUiState()
            UpdateSummary()
            LogService.Add($"Ausgabeordner gesetzt: {dialog.FolderName}")
        End If
    End Sub

    Private Sub btnRandomName_Click(sender As Object, e As RoutedEventArgs)
        ' The "N" format writes the GUID as 32 hex digits without hyphens, giving a name like
        ' archiv_ followed by those digits and ".hca".
        txtArchiveName.Text = $"archiv_{Guid.NewGuid():N}.hca"
        UpdateUiState()
        UpdateSummary()
        LogService.Add("Zufälliger Archivname erzeugt.")
    End Sub

    Private Sub InputChanged(sender As Object, e As RoutedEventArgs)
        ' Choosing archive mode fills an empty archive name from the first collected source; typed
        ' names are kept.
        If rbArchiveMode IsNot Nothing AndAlso sender Is rbArchiveMode Then
            If rbArchiveMode.IsChecked.GetValueOrDefault(False) Then
                SuggestArchiveNameIfEmpty()
            End If
        End If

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

    ''' <summary>
    ''' Restores the default panel brushes, undoing the warning colours
    ''' CompletePartialProgressDisplay sets; ClearValue hands the progress bar foreground back to
    ''' its style.
    ''' </summary>
    Private Sub ResetProgressDisplay()
        _progressDisplay.Reset("Verarbeitung läuft ...", "Bitte warten ...", "Bereit")
        If bdProgressPanel IsNot Nothing Then bdProgressPanel.BorderBrush = TryCast(FindResource("BrushBorderSecondary"), Brush)
        If txtProgressHeader IsNot Nothing Then txtProgressHeader.Foreground = TryCast(FindResource("BrushTextPrimary"), Brush)
        If prgProcessing IsNot Nothing Then prgProcessing.ClearValue(Control.ForegroundProperty)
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
    ''' Marks the run as completed through the helper, then recolours panel, header and bar with the
    ''' warning brush; the recolouring is skipped when the resource is not a Brush.
    ''' </summary>
    Private Sub CompletePartialProgressDisplay(headerText As String, detailText As String)
        _progressDisplay.Complete(headerText, detailText, True, Nothing)

        Dim warningBrush = TryCast(FindResource("BrushOperationWarning"), Brush)
        If warningBrush IsNot Nothing Then
            If bdProgressPanel IsNot Nothing Then bdProgressPanel.BorderBrush = warningBrush
            If txtProgressHeader IsNot Nothing Then txtProgressHeader.Foreground = warningBrush
            If prgProcessing IsNot Nothing Then prgProcessing.Foreground = warningBrush
        End If
    End Sub

    ''' <summary>
    ''' The text depends on fast mode: a reused key versus a newly derived key for this entry.
    ''' </summary>
    Private Function BuildWriteKdfLogText(useLoginKey As Boolean, useFastMode As Boolean) As String
        If useFastMode Then
            Return "Schreiben: " & Helpers.OperationLogHelper.KdfReused()
        End If

        Return "Schreiben: " & Helpers.OperationLogHelper.KdfNew()
    End Function

    ''' <summary>
    ''' Scales by 1024 until under 1024 or at TB. Examples: 1023 gives "1023 Byte", 1536 gives "1.5
    ''' KB", 5368709120 gives "5 GB"; values past TB stay in TB. Negative sizes print "-".
    ''' </summary>
    Private Function FormatByteSize(byteCount As Long) As String
        If byteCount < 0 Then Return "-"

        Dim units As String() = {"Byte", "KB", "MB", "GB", "TB"}
        Dim displayValue As Double = byteCount
        Dim unitIndex As Integer = 0

        While displayValue >= 1024 AndAlso unitIndex < units.Length - 1
            displayValue = displayValue / 1024
            unitIndex += 1
        End While

        If unitIndex = 0 Then
            Return $"{byteCount} {units(unitIndex)}"
        End If

        Return $"{displayValue:0.##} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Initial tooltip texts; several are replaced by mode-dependent texts in
    ''' UpdateEncryptionModeState and UpdateSecureOverwriteState whenever the UI state is refreshed.
    ''' </summary>
    Private Sub ApplyStaticToolTips()
        SetHeimdallToolTip(btnShowAllLog, "Alle Protokolleinträge", "Zeigt alle Meldungen des aktuellen Protokolls an.")
        SetHeimdallToolTip(btnShowErrorLog, "Fehler anzeigen", "Zeigt nur die während des aktuellen Vorgangs erfassten Fehler an.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren", "Entfernt alle aktuell angezeigten Protokolleinträge und Fehlerhinweise.")

        SetHeimdallToolTip(rbUseLoginKey, "Profil-Standardpasswort verwenden", "Verwendet das im aktuell angemeldeten Profil hinterlegte Standard-Dateipasswort. So kannst du verschlüsseln, ohne das Passwort erneut einzugeben.")
        SetHeimdallToolTip(rbUseManualPassword, "Passwort manuell eingeben", "Leitet den Schlüssel direkt aus dem eingegebenen Passwort ab. Geeignet, wenn unabhängig vom Profil oder bewusst mit einem eigenen Passwort verschlüsselt werden soll.")
        SetHeimdallToolTip(txtPassword, "Passwort", "Passwort für die manuelle Verschlüsselung. Es wird nur verwendet, wenn 'Passwort manuell eingeben' ausgewählt ist.")
        SetHeimdallToolTip(txtPasswordVisible, "Passwort im Klartext", "Zeigt bei Bedarf das manuell eingegebene Passwort an. Mit 'Verbergen' wird die Klartextanzeige wieder geleert.")
        SetHeimdallToolTip(btnTogglePasswordVisibility, "Passwort anzeigen oder verbergen", "Schaltet zwischen verdeckter und lesbarer Passworteingabe um.")
        SetHeimdallToolTip(btnOpenPasswordGenerator, "Passwortgenerator öffnen", "Öffnet den vollständigen Heimdall-Generator als Werkzeug. Automatisch einfügen übernimmt das erzeugte Passwort in dieses Feld.")

        SetHeimdallToolTip(rbFastMode, "Schnellmodus", "Argon2id wird einmal pro Vorgang abgeleitet. Das ist bei vielen Dateien deutlich schneller.")
        SetHeimdallToolTip(rbMaxSecurityMode, "Maximalmodus", "Argon2id wird für jede Datei neu abgeleitet. Das trennt die Schlüsselableitung stärker, benötigt aber mehr Zeit.")

        SetHeimdallToolTip(rbSingleFileMode, "Einzeln verschlüsseln", "Verschlüsselt jede Datei als eigene HCF-Datei. Geeignet für normale Nutzung und einzelne Dateiverarbeitung.")
        SetHeimdallToolTip(rbArchiveMode, "Archiv erstellen", "Packt mehrere Dateien in ein verschlüsseltes HCA-Archiv. Dateinamen und Pfadinformationen werden geschützt in den Metadaten gespeichert.")

        SetHeimdallToolTip(rbSingleOutputSameFolder, "Im Originalordner speichern", "Speichert jede erzeugte HCF-Datei im Ordner ihrer jeweiligen Quelldatei.")
        SetHeimdallToolTip(rbSingleOutputCustomFolder, "Im Ausgabeordner speichern", "Speichert alle erzeugten HCF-Dateien in einem gemeinsamen, frei wählbaren Ausgabeordner.")
        SetHeimdallToolTip(chkEncryptNames, "Originalnamen verschlüsseln", "Speichert den ursprünglichen Dateinamen verschlüsselt in den geschützten Metadaten. Nach außen bleibt der echte Dateiname verborgen.")
        SetHeimdallToolTip(rbKeepOriginalExtension, "Dateiendung beibehalten", "Behält bei sichtbaren Dateinamen die ursprüngliche Dateiendung vor der Heimdall-Endung bei, zum Beispiel 'Dokument.pdf.hcf'.")
        SetHeimdallToolTip(rbHideOriginalExtension, "Dateiendung verbergen", "Entfernt bei sichtbaren Dateinamen die ursprüngliche Dateiendung. Aus 'Dokument.pdf' wird beispielsweise 'Dokument.hcf'.")

        SetHeimdallToolTip(txtOutputFolder, "Ausgabeordner", "Legt den Ordner fest, in dem die verschlüsselten Dateien oder das Archiv gespeichert werden.")
        SetHeimdallToolTip(btnBrowseOutputFolder, "Ausgabeordner auswählen", "Öffnet die Ordnerauswahl für den gewünschten Ausgabeordner.")
        SetHeimdallToolTip(txtArchiveName, "Archivname", "Der lesbare Archivname bleibt verschlüsselt im Archiv erhalten. Die Endung .hca wird bei Bedarf automatisch ergänzt.")
        SetHeimdallToolTip(chkConcealArchiveName, "Archivnamen verschleiern", "Speichert die Archivdatei unter einem Zufallsnamen. Der eingegebene Archivname bleibt verschlüsselt im Archiv erhalten.")
        SetHeimdallToolTip(btnRandomName, "Zufälliger Archivname", "Ersetzt den Namen im Textfeld durch einen Zufallsnamen. Dieser wird auch als lesbarer Archivname gespeichert.")
        SetHeimdallToolTip(chkStripSystemPath, "Systempfad im Archiv verkürzen", "Verkürzt bekannte Windows-Benutzerpfade auf einen relativen Pfad. Dadurch werden unnötige System- und Benutzerpfadanteile nicht im Archiv abgelegt.")

        SetHeimdallToolTip(chkDeleteSourceFiles, "Quelldateien löschen", "Löscht eine Quelldatei erst, nachdem ihre Verschlüsselung erfolgreich abgeschlossen wurde. Im Archivmodus erfolgt die Löschung derzeit nach dem erfolgreichen Schreiben des jeweiligen Archiveintrags.")
        SetHeimdallToolTip(expDeleteOptions, "Erweiterte Löschoptionen", "Öffnet zusätzliche Einstellungen für das Überschreiben von Quelldateien vor dem Löschen.")
        SetHeimdallToolTip(chkSecureOverwrite, "Sicher überschreiben", "Überschreibt die Quelldatei vor dem Löschen. Bei SSDs kann wegen Wear-Leveling und interner Speicherverwaltung keine vollständige physische Löschung garantiert werden.")
        SetHeimdallToolTip(cmbOverwritePasses, "Überschreibdurchgänge", "Legt fest, wie oft die Quelldatei vor dem Löschen mit Zufallsdaten überschrieben wird. Mehr Durchgänge erhöhen den Zeitaufwand.")

        SetHeimdallToolTip(btnStartEncryption, "Verschlüsselung starten", "Startet die Verschlüsselung mit den aktuell gewählten Dateien und Einstellungen.")
    End Sub

    ''' <summary>
    ''' Builds a new two-block ToolTip on each call, replacing the previous one. ShowOnDisabled lets
    ''' disabled controls still display their "only available when" explanations. FindResource
    ''' throws if a style key is not found.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim contentPanel As New StackPanel()
        Dim titleBlock As New TextBlock With {.Text = title}
        Dim bodyBlock As New TextBlock With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0)
        }

        titleBlock.Style = TryCast(FindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(FindResource("TooltipText"), Style)

        contentPanel.Children.Add(titleBlock)
        contentPanel.Children.Add(bodyBlock)

        element.ToolTip = New ToolTip With {
            .Content = contentPanel
        }

        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' GetEntryAssembly can return Nothing, so the executing assembly is used then; without a
    ''' version the footer shows just the product name.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return

        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then
            assembly = Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim version As Version = assembly.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(version)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim parts As New List(Of Integer) From {version.Major, version.Minor}
        If version.Build > 0 OrElse version.Revision > 0 Then
            parts.Add(Math.Max(0, version.Build))
        End If
        If version.Revision > 0 Then
            parts.Add(version.Revision)
        End If

        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Singular form for exactly one file, plural otherwise, including zero.
    ''' </summary>
    Private Shared Function FormatFileCount(count As Integer) As String
        Return If(count = 1, "1 Datei", $"{count} Dateien")
    End Function

    ''' <summary>
    ''' Passt Sichtbarkeit/Enabled je nach Encryption-Mode an.
    ''' Im Manual-Mode ist das txtPassword aktiv, ansonsten deaktiviert.
    ''' </summary>
    Private Sub UpdateUiState()
        ' The start zone is refreshed last, after the control states it summarizes have been
        ' updated.
        UpdateEncryptionModeState()
        UpdateSecureOverwriteState()
        UpdatePasswordState()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' An empty reason means ready; the start zone style, badge text, badge colour and start button
    ''' all follow that one result.
    ''' </summary>
    Private Sub UpdateStartZoneState()
        If bdStartZone Is Nothing Then Return

        Dim missingReason As String = GetStartMissingReason()
        Dim isReady As Boolean = String.IsNullOrWhiteSpace(missingReason)
        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        If txtStartZoneStatus IsNot Nothing Then
            txtStartZoneStatus.Text = If(isReady, "Bereit für die Verschlüsselung", missingReason)
        End If
        If txtStartZoneBadge IsNot Nothing Then
            txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
            txtStartZoneBadge.Foreground = TryCast(FindResource(If(isReady, "BrushTextPrimary", "BrushTextSecondary")), Brush)
        End If

        If btnStartEncryption IsNot Nothing Then
            btnStartEncryption.IsEnabled = isReady
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failing one decides the message. Example: with no
    ''' mode chosen and no files, only the mode message is shown. An empty string means the run can
    ''' start.
    ''' </summary>
    Private Function GetStartMissingReason() As String
        Dim archiveMode As Boolean = rbArchiveMode IsNot Nothing AndAlso rbArchiveMode.IsChecked.GetValueOrDefault(False)
        Dim singleMode As Boolean = rbSingleFileMode IsNot Nothing AndAlso rbSingleFileMode.IsChecked.GetValueOrDefault(False)
        If Not archiveMode AndAlso Not singleMode Then Return "Bitte einen Modus wählen."

        Dim sourceCount As Integer = 0
        If collectionView IsNot Nothing AndAlso collectionView.CollectionSession IsNot Nothing Then
            sourceCount = collectionView.CollectionSession.ItemCount
        End If
        If sourceCount <= 0 Then
            Return "Bitte zuerst Dateien hinzufügen."
        End If

        ' In profile mode the stored password is fetched only to test that it exists, then zeroed
        ' in Finally.
        If ShouldUseLoginKey() Then
            If Not SessionManager.IsLoggedIn Then
                Return "Bitte zuerst ein Profil anmelden."
            End If

            Dim passwordBytes As Byte() = Nothing
            Try
                passwordBytes = SessionManager.GetDefaultFilePasswordBytes()
                If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then
                    Return "Im Profil ist kein Standard-Dateipasswort gespeichert."
                End If
            Catch
                ' A failure to read the stored password becomes a message instead of an exception,
                ' because this check runs during ordinary UI refreshes.
                Return "Das Profil-Standardpasswort ist derzeit nicht verfügbar."
            Finally
                HeimdallCrypto.SecureZero(passwordBytes)
            End Try
        ElseIf txtPassword Is Nothing OrElse String.IsNullOrWhiteSpace(txtPassword.Password) Then
            Return "Bitte ein Passwort eingeben."
        End If

        ' Archive mode needs both an output folder and a name; single-file mode needs a folder
        ' only when the custom-folder option is selected.
        If archiveMode Then
            If txtOutputFolder Is Nothing OrElse String.IsNullOrWhiteSpace(txtOutputFolder.Text) Then
                Return "Bitte einen Ausgabeordner wählen."
            End If
            If txtArchiveName Is Nothing OrElse String.IsNullOrWhiteSpace(txtArchiveName.Text) Then
                Return "Bitte einen Archivnamen angeben."
            End If
        End If

        If singleMode AndAlso rbSingleOutputCustomFolder IsNot Nothing Then
            If rbSingleOutputCustomFolder.IsChecked.GetValueOrDefault(False) Then
                If txtOutputFolder Is Nothing OrElse String.IsNullOrWhiteSpace(txtOutputFolder.Text) Then
                    Return "Bitte einen Ausgabeordner wählen."
                End If
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Shows, enables and retitles the mode-specific controls. Archive mode shows name, concealment
    ''' and path options; single-file mode shows the output-location choice; the output folder
    ''' appears for archive mode or for single-file mode with a custom folder.
    ''' </summary>
    Private Sub UpdateEncryptionModeState()
        If rbArchiveMode Is Nothing OrElse rbSingleFileMode Is Nothing Then Return

        Dim archiveMode As Boolean = rbArchiveMode.IsChecked.GetValueOrDefault(False)
        Dim singleMode As Boolean = rbSingleFileMode.IsChecked.GetValueOrDefault(False)
        Dim singleCustomFolder As Boolean = False
        If rbSingleOutputCustomFolder IsNot Nothing Then
            singleCustomFolder = rbSingleOutputCustomFolder.IsChecked.GetValueOrDefault(False)
        End If

        If txtSingleFileOutputLabel IsNot Nothing Then
            txtSingleFileOutputLabel.Visibility = If(singleMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If bdSingleFileOutputMode IsNot Nothing Then
            bdSingleFileOutputMode.Visibility = If(singleMode, Visibility.Visible, Visibility.Collapsed)
        End If
        ' An absent checkbox or an indeterminate state counts as encrypted names; extension
        ' options only make sense when visible names are kept in single-file mode.
        Dim encryptNames As Boolean = chkEncryptNames Is Nothing OrElse chkEncryptNames.IsChecked.GetValueOrDefault(True)
        Dim showExtensionOptions As Boolean = singleMode AndAlso Not encryptNames

        If bdOriginalExtensionMode IsNot Nothing Then
            bdOriginalExtensionMode.Visibility = If(showExtensionOptions, Visibility.Visible, Visibility.Collapsed)
        End If
        If rbKeepOriginalExtension IsNot Nothing Then
            rbKeepOriginalExtension.IsEnabled = showExtensionOptions
        End If
        If rbHideOriginalExtension IsNot Nothing Then
            rbHideOriginalExtension.IsEnabled = showExtensionOptions
        End If

        If txtArchiveNameLabel IsNot Nothing Then
            txtArchiveNameLabel.Visibility = If(archiveMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If gridArchiveName IsNot Nothing Then
            gridArchiveName.Visibility = If(archiveMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If chkConcealArchiveName IsNot Nothing Then
            chkConcealArchiveName.Visibility = If(archiveMode, Visibility.Visible, Visibility.Collapsed)
            chkConcealArchiveName.IsEnabled = archiveMode
        End If
        If txtArchivePathOptionLabel IsNot Nothing Then
            txtArchivePathOptionLabel.Visibility = If(archiveMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If bdArchivePathOption IsNot Nothing Then
            bdArchivePathOption.Visibility = If(archiveMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If txtArchiveName IsNot Nothing Then
            txtArchiveName.IsEnabled = archiveMode
            ' Tooltips are swapped to an explanation while the control is disabled;
            ' SetHeimdallToolTip enables showing them on disabled controls.
            SetHeimdallToolTip(txtArchiveName, "Archivname", If(archiveMode, "Der lesbare Archivname bleibt verschlüsselt im Archiv erhalten. Die Endung .hca wird bei Bedarf automatisch ergänzt.", "Nur im Archivmodus verfügbar."))
        End If
        If btnRandomName IsNot Nothing Then
            btnRandomName.IsEnabled = archiveMode
            SetHeimdallToolTip(btnRandomName, "Zufälliger Archivname", If(archiveMode, "Ersetzt den Namen im Textfeld durch einen Zufallsnamen. Dieser wird auch als lesbarer Archivname gespeichert.", "Nur im Archivmodus verfügbar."))
        End If
        If chkStripSystemPath IsNot Nothing Then
            chkStripSystemPath.IsEnabled = archiveMode
            SetHeimdallToolTip(chkStripSystemPath, "Systempfad im Archiv verkürzen", If(archiveMode, "Verkürzt bekannte Windows-Benutzerpfade auf einen relativen Pfad. Dadurch werden unnötige System- und Benutzerpfadanteile nicht im Archiv abgelegt.", "Nur im Archivmodus verfügbar."))
        End If
        If rbSingleOutputSameFolder IsNot Nothing Then
            rbSingleOutputSameFolder.IsEnabled = singleMode
        End If
        If rbSingleOutputCustomFolder IsNot Nothing Then
            rbSingleOutputCustomFolder.IsEnabled = singleMode
        End If

        ' Example: single-file mode with "same folder" hides the folder picker, while switching to
        ' the custom folder or to archive mode shows it.
        Dim showOutputFolder As Boolean = archiveMode OrElse (singleMode AndAlso singleCustomFolder)
        If txtOutputFolderLabel IsNot Nothing Then
            txtOutputFolderLabel.Visibility = If(showOutputFolder, Visibility.Visible, Visibility.Collapsed)
        End If
        If gridOutputFolder IsNot Nothing Then
            gridOutputFolder.Visibility = If(showOutputFolder, Visibility.Visible, Visibility.Collapsed)
        End If
        If txtOutputFolder IsNot Nothing Then
            txtOutputFolder.IsEnabled = showOutputFolder
            SetHeimdallToolTip(txtOutputFolder, "Ausgabeordner", If(singleMode AndAlso Not singleCustomFolder, "Im Einzelmodus nur verfügbar, wenn ein eigener Ausgabeordner gewählt ist.", "Legt den Ordner fest, in dem die verschlüsselten Dateien oder das Archiv gespeichert werden."))
        End If
        If btnBrowseOutputFolder IsNot Nothing Then
            btnBrowseOutputFolder.IsEnabled = showOutputFolder
            SetHeimdallToolTip(btnBrowseOutputFolder, "Ausgabeordner auswählen", If(singleMode AndAlso Not singleCustomFolder, "Im Einzelmodus nur verfügbar, wenn ein eigener Ausgabeordner gewählt ist.", "Öffnet die Ordnerauswahl für den gewünschten Ausgabeordner."))
        End If

    End Sub

    ''' <summary>
    ''' Enables options in a chain: delete sources, then secure overwrite, then the pass count.
    ''' Turning deletion off hides the expander and closes it, so it starts collapsed when shown
    ''' again.
    ''' </summary>
    Private Sub UpdateSecureOverwriteState()
        If chkDeleteSourceFiles Is Nothing Then Return

        Dim deleteEnabled As Boolean = chkDeleteSourceFiles.IsChecked.GetValueOrDefault(False)

        If expDeleteOptions IsNot Nothing Then
            expDeleteOptions.Visibility = If(deleteEnabled, Visibility.Visible, Visibility.Collapsed)

            If Not deleteEnabled Then
                expDeleteOptions.IsExpanded = False
            End If
        End If

        If chkSecureOverwrite IsNot Nothing Then
            chkSecureOverwrite.IsEnabled = deleteEnabled
            chkSecureOverwrite.Opacity = If(deleteEnabled, 1.0, 0.5)
            SetHeimdallToolTip(chkSecureOverwrite, "Sicher überschreiben",
            If(deleteEnabled,
            "Überschreibt die Quelldatei vor dem Löschen. Bei SSDs kann wegen Wear-Leveling und interner Speicherverwaltung keine vollständige physische Löschung garantiert werden.",
            "Nur verfügbar, wenn Quelldateien nach erfolgreicher Verschlüsselung gelöscht werden."))
        End If

        ' The pass selector is active only when deletion and secure overwrite are both checked.
        Dim overwriteOptionsEnabled As Boolean =
        deleteEnabled AndAlso
        chkSecureOverwrite IsNot Nothing AndAlso
        chkSecureOverwrite.IsChecked.GetValueOrDefault(False)

        If txtOverwritePassesLabel IsNot Nothing Then
            txtOverwritePassesLabel.Opacity = If(overwriteOptionsEnabled, 1.0, 0.5)
        End If

        If cmbOverwritePasses IsNot Nothing Then
            cmbOverwritePasses.IsEnabled = overwriteOptionsEnabled
            cmbOverwritePasses.Opacity = If(overwriteOptionsEnabled, 1.0, 0.5)
            SetHeimdallToolTip(cmbOverwritePasses, "Überschreibdurchgänge",
            If(overwriteOptionsEnabled,
            "Legt fest, wie oft die Quelldatei vor dem Löschen mit Zufallsdaten überschrieben wird. Mehr Durchgänge erhöhen den Zeitaufwand.",
            "Nur verfügbar, wenn 'Sicher überschreiben' aktiviert ist."))
        End If
    End Sub

    ''' <summary>
    ''' The helper decides whether txtPassword is enabled; the visible-text box and toggle follow
    ''' that state.
    ''' </summary>
    Private Sub UpdatePasswordState()
        If txtPassword Is Nothing Then Return

        Helpers.CredentialUiHelper.UpdatePasswordState(rbUseLoginKey, rbUseManualPassword, txtPassword, txtPasswordLabel)
        If txtPasswordVisible IsNot Nothing Then
            txtPasswordVisible.IsEnabled = txtPassword.IsEnabled
        End If
        If btnTogglePasswordVisibility IsNot Nothing Then
            btnTogglePasswordVisibility.IsEnabled = txtPassword.IsEnabled
        End If

        ' If the password becomes disabled while shown in plain text, the view is switched back,
        ' which also clears the TextBox.
        If Not txtPassword.IsEnabled AndAlso _passwordVisible Then
            SetPasswordVisibility(False)
        End If

    End Sub

    ''' <summary>
    ''' Writes the three summary lines for sources, mode/protection and output; it does nothing
    ''' while any of the summary controls is missing.
    ''' </summary>
    Private Sub UpdateSummary()

        If txtSummaryFiles Is Nothing OrElse txtSummaryMode Is Nothing OrElse txtSummaryArchive Is Nothing OrElse txtStatus Is Nothing Then Return

        Dim collectionSession As CollectionSession = Nothing
        If collectionView IsNot Nothing Then
            collectionSession = collectionView.CollectionSession
        End If

        Dim sourceCount As Integer = 0
        Dim totalSize As Int64 = 0

        If collectionSession IsNot Nothing Then
            sourceCount = collectionSession.ItemCount
            totalSize = collectionSession.TotalSizeBytes
        End If

        Dim entryCountText As String = If(sourceCount = 1, "1 Eintrag", $"{sourceCount} Einträge")
        txtSummaryFiles.Text = $"Quellen: {entryCountText} | Gesamtgröße: {Helpers.FileSizeHelper.FormatSize(totalSize)}"

        Dim singleMode As Boolean = rbSingleFileMode IsNot Nothing AndAlso rbSingleFileMode.IsChecked.GetValueOrDefault(False)
        Dim archiveMode As Boolean = rbArchiveMode IsNot Nothing AndAlso rbArchiveMode.IsChecked.GetValueOrDefault(False)
        ' The mode text falls back to the archive label when neither option is checked; the output
        ' line below reports that case separately.
        Dim modeText As String = If(singleMode, "Einzeln verschlüsseln", "Archiv erstellen")
        Dim protectionText As String
        ' Profile mode is reported without checking the stored password; GetStartMissingReason
        ' does that check.
        If rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            protectionText = "Profil-Standardpasswort"
        ElseIf txtPassword Is Nothing OrElse String.IsNullOrWhiteSpace(txtPassword.Password) Then
            protectionText = "Passwort (leer)"
        Else
            protectionText = "Passwort"
        End If
        txtSummaryMode.Text = $"Modus: {modeText} | Schutz: {protectionText}"

        Dim outputFolder As String = String.Empty
        Dim archiveName As String = String.Empty
        Dim singleCustomFolder As Boolean = False
        If txtOutputFolder IsNot Nothing Then
            outputFolder = txtOutputFolder.Text.Trim()
        End If
        If txtArchiveName IsNot Nothing Then
            archiveName = txtArchiveName.Text.Trim()
        End If
        If rbSingleOutputCustomFolder IsNot Nothing Then
            singleCustomFolder = rbSingleOutputCustomFolder.IsChecked.GetValueOrDefault(False)
        End If

        ' Output description: single-file mode reports per-file or custom-folder output; archive
        ' mode reports missing folder, missing name, concealed name or the full target path.
        If singleMode Then
            If singleCustomFolder Then
                If String.IsNullOrWhiteSpace(outputFolder) Then
                    txtSummaryArchive.Text = "Ausgabe: Definierter Ausgabeordner ist noch nicht gewählt"
                Else
                    txtSummaryArchive.Text = $"Ausgabe: Einzeldateien nach {outputFolder}"
                End If
            Else
                txtSummaryArchive.Text = "Ausgabe: Einzeldateien bleiben im jeweiligen Originalordner"
            End If
        ElseIf archiveMode Then
            If String.IsNullOrWhiteSpace(outputFolder) Then
                txtSummaryArchive.Text = "Archiv: Kein Ausgabeordner gewählt"
            ElseIf String.IsNullOrWhiteSpace(archiveName) Then
                txtSummaryArchive.Text = $"Archiv: {outputFolder}\[kein Dateiname]"
            Else
                If chkConcealArchiveName IsNot Nothing AndAlso chkConcealArchiveName.IsChecked.GetValueOrDefault(False) Then
                    ' With concealment the readable name is shown together with the note that the
                    ' file on disk gets a random name.
                    txtSummaryArchive.Text = $"Archiv: {archiveName} | Ausgabe unter Zufallsnamen nach {outputFolder}"
                Else
                    txtSummaryArchive.Text = $"Archiv: {outputFolder}\{archiveName}"
                End If
            End If
        Else
            txtSummaryArchive.Text = "Ausgabe: Keine Auswahl getroffen"
        End If
    End Sub

    Private Function ShouldUseFastMode() As Boolean
        Return rbFastMode IsNot Nothing AndAlso rbFastMode.IsChecked.GetValueOrDefault(False)
    End Function

    Private Function GetProtectionModeLogText(useFastMode As Boolean, useLoginKey As Boolean) As String
        Dim passwordSource As String = If(useLoginKey, "Profil-Standardpasswort", "Manuelle Passworteingabe")
        If useFastMode Then
            Return $"{passwordSource} / Schnellmodus (1x Argon2id pro Vorgang)"
        End If

        Return $"{passwordSource} / Maximalmodus (Argon2id pro Datei)"
    End Function

    ''' <summary>
    ''' In fast mode it returns the same shared key array, not a copy, which is why callers zero the
    ''' key per entry only outside fast mode and the shared key is zeroed once at the end of the
    ''' run. In maximum mode it derives a separate key for the entry.
    ''' </summary>
    Private Function BuildEntryWorkingKeyForMode(useLoginKey As Boolean,
                                                 useFastMode As Boolean,
                                                 sharedKey As Byte(),
                                                 sharedKdfInfo As HeimdallCrypto.KdfHeaderInfo,
                                                 passwordBytes As Byte(),
                                                 ByRef kdfInfo As HeimdallCrypto.KdfHeaderInfo) As Byte()
        kdfInfo = Nothing

        If useFastMode Then
            If sharedKey Is Nothing OrElse sharedKey.Length = 0 Then
                Throw New InvalidOperationException("Schnellmodus-Key fehlt.")
            End If

            ' Each entry gets its own copy of the KDF header, so the salt array written with one
            ' entry is not shared with the next.
            kdfInfo = CloneKdfHeaderInfo(sharedKdfInfo)
            Return sharedKey
        End If

        Return BuildEntryWorkingKey(passwordBytes, kdfInfo)
    End Function

    ''' <summary>
    ''' Copies the header values and clones the salt; a Nothing salt becomes an empty array.
    ''' </summary>
    Private Function CloneKdfHeaderInfo(source As HeimdallCrypto.KdfHeaderInfo) As HeimdallCrypto.KdfHeaderInfo
        If source Is Nothing Then Return Nothing

        Return New HeimdallCrypto.KdfHeaderInfo With {
            .KdfName = source.KdfName,
            .MemoryKiB = source.MemoryKiB,
            .Iterations = source.Iterations,
            .Parallelism = source.Parallelism,
            .Salt = If(source.Salt Is Nothing, Array.Empty(Of Byte)(), CType(source.Salt.Clone(), Byte()))
        }
    End Function

    Private Function ShouldUseLoginKey() As Boolean
        Return rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False)
    End Function

    ''' <summary>
    ''' Rejects whitespace-only input, the same test GetStartMissingReason applies, and returns
    ''' UTF-8 bytes that the caller owns and zeroes.
    ''' </summary>
    Private Function GetManualPasswordBytesOrThrow() As Byte()
        Dim manualPassword As String = If(txtPassword Is Nothing, String.Empty, txtPassword.Password)
        If String.IsNullOrWhiteSpace(manualPassword) Then
            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If

        Return System.Text.Encoding.UTF8.GetBytes(manualPassword)
    End Function

    ''' <summary>
    ''' Derives a key through KeyDerivationService and copies its parameters and salt into a header
    ''' object for the caller to store with the encrypted data.
    ''' </summary>
    Private Function BuildEntryWorkingKey(passwordBytes As Byte(), ByRef kdfInfo As HeimdallCrypto.KdfHeaderInfo) As Byte()
        kdfInfo = Nothing

        If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then
            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If

        Dim derivedKdf = KeyDerivationService.CreateDerivedKey(passwordBytes)
        kdfInfo = New HeimdallCrypto.KdfHeaderInfo With {
            .KdfName = derivedKdf.KdfName,
            .MemoryKiB = derivedKdf.MemoryKiB,
            .Iterations = derivedKdf.Iterations,
            .Parallelism = derivedKdf.Parallelism,
            .Salt = If(derivedKdf.Salt Is Nothing, Array.Empty(Of Byte)(), CType(derivedKdf.Salt.Clone(), Byte()))
        }

        Return derivedKdf.Key
    End Function

    ''' <summary>
    ''' Copies the file entries that have a source path into a new list; items of other types are
    ''' left out.
    ''' </summary>
    Private Function GetSourceItemsSnapshot() As List(Of CollectionItem)
        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then Return New List(Of CollectionItem)

        Return CollectionSession.Items _
            .Where(Function(x) x IsNot Nothing AndAlso x.ItemType = CollectionItemType.File AndAlso Not String.IsNullOrWhiteSpace(x.SourcePath)) _
            .ToList()
    End Function

    ''' <summary>
    ''' Suggests a name only when a path appears that was absent before. Example: previous {a, b},
    ''' now {a} does nothing; now {a, b, c} suggests, if the name field is empty. Removing and
    ''' re-adding an item counts as an addition.
    ''' </summary>
    Private Sub UpdateArchiveNameSuggestion()
        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then Return

        Dim currentSourcePaths As New HashSet(Of String)(
            CollectionSession.Items _
                .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SourcePath)) _
                .Select(Function(item) item.SourcePath),
            StringComparer.OrdinalIgnoreCase)

        Dim addedSourceItem As Boolean = currentSourcePaths.Any(
            Function(sourcePath) Not _archiveNameSourcePaths.Contains(sourcePath))

        _archiveNameSourcePaths = currentSourcePaths

        If addedSourceItem Then
            SuggestArchiveNameIfEmpty()
        End If
    End Sub

    ''' <summary>
    ''' Never replaces a typed name; it takes the first collected item with a path, file or folder,
    ''' and writes the sanitized suggestion without an extension.
    ''' </summary>
    Private Sub SuggestArchiveNameIfEmpty()
        If txtArchiveName Is Nothing OrElse Not String.IsNullOrWhiteSpace(txtArchiveName.Text) Then Return
        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then Return

        Dim firstItem = CollectionSession.Items _
        .FirstOrDefault(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SourcePath))

        If firstItem Is Nothing Then Return

        Dim suggestedBaseName = GetArchiveNameSuggestion(firstItem.SourcePath, firstItem.ItemType = CollectionItemType.Folder)
        If String.IsNullOrWhiteSpace(suggestedBaseName) Then Return

        txtArchiveName.Text = MakeSafeArchiveFileName(suggestedBaseName)
    End Sub

    ''' <summary>
    ''' Names the folder holding a file, or the folder itself. Examples: "C:\Data\Report.pdf" gives
    ''' "Data"; "C:\Report.pdf" gives "Laufwerk C". Invalid paths give an empty string.
    ''' </summary>
    Private Shared Function GetArchiveNameSuggestion(sourcePath As String, isFolder As Boolean) As String
        If String.IsNullOrWhiteSpace(sourcePath) Then Return String.Empty

        Try
            Dim fullPath = IO.Path.GetFullPath(sourcePath)
            Dim parentFolderPath = If(isFolder, fullPath, IO.Path.GetDirectoryName(fullPath))

            If String.IsNullOrWhiteSpace(parentFolderPath) Then Return String.Empty

            Dim rootPath = IO.Path.GetPathRoot(parentFolderPath)
            Dim normalizedParent = parentFolderPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim normalizedRoot = rootPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

            ' When the parent is the volume root, a folder name cannot be used, so the root itself
            ' is named.
            If String.Equals(normalizedParent, normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                If normalizedRoot.EndsWith(":", StringComparison.Ordinal) Then
                    Return "Laufwerk " & normalizedRoot.TrimEnd(":"c)
                End If

                ' Non-drive roots such as "\\host\share\" yield their last segment, here "share".
                Return normalizedRoot.Split({IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
            End If

            Return IO.Path.GetFileName(normalizedParent)
        Catch ex As Exception When TypeOf ex Is ArgumentException _
                               OrElse TypeOf ex Is NotSupportedException _
                               OrElse TypeOf ex Is PathTooLongException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' NormalizeArchiveFileName runs in both cases, so a blank name is rejected even when a random
    ''' physical name will be used; EnsureUniquePath keeps an existing archive from being
    ''' overwritten.
    ''' </summary>
    Private Function BuildArchiveOutputPath(outputFolder As String, archiveName As String, concealArchiveName As Boolean) As String
        If String.IsNullOrWhiteSpace(outputFolder) Then
            Throw New InvalidOperationException("Bitte einen Ausgabeordner für das Archiv wählen.")
        End If

        Dim baseArchiveName As String = NormalizeArchiveFileName(archiveName)
        Dim physicalArchiveName As String = If(concealArchiveName, Helpers.FileNameGenerator.CreateRandomFileName(16, ".hca"), baseArchiveName)
        Dim outputPath As String = IO.Path.Combine(outputFolder, physicalArchiveName)
        Return EnsureUniquePath(outputPath)
    End Function

    ''' <summary>
    ''' Examples: "Backup" becomes "Backup.hca", "Backup.zip" becomes "Backup.hca", "a:b" becomes
    ''' "a_b.hca".
    ''' </summary>
    Private Function NormalizeArchiveFileName(archiveName As String) As String
        If String.IsNullOrWhiteSpace(archiveName) Then
            Throw New InvalidOperationException("Bitte einen Archivnamen angeben.")
        End If

        Dim normalizedName As String = MakeSafeArchiveFileName(archiveName.Trim())

        If Not normalizedName.EndsWith(".hca", StringComparison.OrdinalIgnoreCase) Then
            normalizedName = IO.Path.GetFileNameWithoutExtension(normalizedName) & ".hca"
        End If

        Return normalizedName
    End Function

    ''' <summary>
    ''' Checks writability by creating the folder if needed and writing a one-byte probe file,
    ''' turning access and I/O failures into InvalidOperationException with the folder path in the
    ''' message.
    ''' </summary>
    Private Shared Sub EnsureOutputFolderWritable(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Der Ausgabeordner ist ungültig.")
        End If

        Dim normalizedFolder As String
        Try
            normalizedFolder = IO.Path.GetFullPath(folderPath)
        Catch ex As Exception When TypeOf ex Is ArgumentException _
                               OrElse TypeOf ex Is NotSupportedException _
                               OrElse TypeOf ex Is PathTooLongException
            Throw New InvalidOperationException($"Der Ausgabeordner ist ungültig:{Environment.NewLine}{folderPath}", ex)
        End Try

        Dim testFilePath As String = IO.Path.Combine(normalizedFolder, $".heimdall_write_test_{Guid.NewGuid():N}.tmp")
        Try
            If Not IO.Directory.Exists(normalizedFolder) Then
                IO.Directory.CreateDirectory(normalizedFolder)
            End If

            ' CreateNew with a GUID name ensures the probe cannot overwrite an existing file.
            Using stream As New IO.FileStream(testFilePath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                stream.WriteByte(0)
                stream.Flush()
            End Using
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException($"Keine Schreibberechtigung für den Ausgabeordner:{Environment.NewLine}{normalizedFolder}", ex)
        Catch ex As IO.IOException
            Throw New InvalidOperationException($"Der Ausgabeordner kann nicht beschrieben werden:{Environment.NewLine}{normalizedFolder}{Environment.NewLine}{ex.Message}", ex)
        Finally
            ' The probe is removed whether the write succeeded or not; a failure to delete it does
            ' not fail the check.
            Try
                If IO.File.Exists(testFilePath) Then
                    IO.File.Delete(testFilePath)
                End If
            Catch
                ' Temporäre Testdatei ist nicht kritisch.
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each character that is invalid in file names with "_"; a blank result falls back to
    ''' "archiv.hca".
    ''' </summary>
    Private Function MakeSafeArchiveFileName(fileName As String) As String
        Dim safeName As String = fileName
        For Each invalidChar As Char In IO.Path.GetInvalidFileNameChars()
            safeName = safeName.Replace(invalidChar, "_"c)
        Next

        If String.IsNullOrWhiteSpace(safeName) Then safeName = "archiv.hca"
        Return safeName
    End Function

    ''' <summary>
    ''' Reads timestamps and attributes from the source file when the entry is built; the batch,
    ''' archive id and archive name are stored with each entry.
    ''' </summary>
    Private Function BuildArchiveEntryMetadata(sourceFile As String, storedPath As String, batchId As String, archiveId As String, archiveName As String) As HeimdallCrypto.EntryMetadata
        Dim sourceInfo As New IO.FileInfo(sourceFile)
        Return New HeimdallCrypto.EntryMetadata With {
            .FileName = sourceInfo.Name,
            .RelativePath = storedPath,
            .CreatedUtcTicks = sourceInfo.CreationTimeUtc.Ticks,
            .ModifiedUtcTicks = sourceInfo.LastWriteTimeUtc.Ticks,
            .Attributes = CInt(sourceInfo.Attributes),
            .BatchId = batchId,
            .ArchiveId = archiveId,
            .ArchiveName = archiveName
        }
    End Function

    Private Function BuildStoredPath(sourceFile As String, stripSystemPath As Boolean) As String
        If String.IsNullOrWhiteSpace(sourceFile) Then
            Throw New ArgumentException("Quelldatei fehlt.", NameOf(sourceFile))
        End If

        Dim fullPath As String = IO.Path.GetFullPath(sourceFile)

        If stripSystemPath Then
            Dim relativeSystemPath As String = Nothing
            If TryBuildPathRelativeToKnownSystemFolder(fullPath, relativeSystemPath) Then
                Return relativeSystemPath
            End If
        End If

        Dim rootPath As String = IO.Path.GetPathRoot(fullPath)
        Dim relativePath As String = fullPath

        ' Removing the root turns the absolute path into a drive-independent relative one.
        If Not String.IsNullOrWhiteSpace(rootPath) AndAlso fullPath.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then
            relativePath = fullPath.Substring(rootPath.Length)
        End If

        relativePath = relativePath.TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

        ' If nothing remains after the root, the file name is used so the stored path is not
        ' empty.
        If String.IsNullOrWhiteSpace(relativePath) Then
            Return IO.Path.GetFileName(fullPath)
        End If

        Return relativePath
    End Function

    ''' <summary>
    ''' The first known folder that contains the path wins; the result keeps that folder's own name
    ''' as its first segment.
    ''' </summary>
    Private Function TryBuildPathRelativeToKnownSystemFolder(fullPath As String, ByRef relativePath As String) As Boolean
        relativePath = Nothing

        For Each systemFolder In GetKnownSystemFolderPaths()
            If String.IsNullOrWhiteSpace(systemFolder) Then Continue For

            Dim normalizedSystemFolder As String = NormalizeDirectoryPathForCompare(systemFolder)
            If fullPath.StartsWith(normalizedSystemFolder, StringComparison.OrdinalIgnoreCase) Then
                Dim systemFolderInfo As New IO.DirectoryInfo(systemFolder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
                Dim relativeRemainder As String = fullPath.Substring(normalizedSystemFolder.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

                If String.IsNullOrWhiteSpace(relativeRemainder) Then
                    relativePath = systemFolderInfo.Name
                Else
                    relativePath = IO.Path.Combine(systemFolderInfo.Name, relativeRemainder)
                End If

                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Known user folders in a fixed order; empty results for folders the system does not define
    ''' are dropped and duplicates removed case-insensitively.
    ''' </summary>
    Private Function GetKnownSystemFolderPaths() As List(Of String)
        Dim result As New List(Of String)
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos))
        result.Add(Environment.GetFolderPath(Environment.SpecialFolder.Favorites))
        Return result.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Full path with exactly one trailing separator, for prefix comparisons.
    ''' </summary>
    Private Function NormalizeDirectoryPathForCompare(pathValue As String) As String
        Return IO.Path.GetFullPath(pathValue).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Builds the single-file work list: plain file paths are taken directly, folders are expanded
    ''' recursively, and the set drops duplicates case-insensitively. Paths that exist neither as
    ''' file nor folder are skipped. An exception from the folder enumeration reaches the caller,
    ''' which ends the run before any file is encrypted.
    ''' </summary>
    Private Function GetSourceFilesFromCollection() As List(Of String)
        Dim result As New List(Of String)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then Return result

        For Each entry As Object In CollectionSession.Items
            Dim candidatePath As String = TryGetPathFromCollectionItem(entry)
            If String.IsNullOrWhiteSpace(candidatePath) Then Continue For

            If IO.File.Exists(candidatePath) Then
                If seen.Add(candidatePath) Then result.Add(candidatePath)
            ElseIf IO.Directory.Exists(candidatePath) Then
                For Each filePath In IO.Directory.GetFiles(candidatePath, "*", IO.SearchOption.AllDirectories)
                    If seen.Add(filePath) Then result.Add(filePath)
                Next
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Looks up the candidate property names in order through reflection and returns the first
    ''' non-blank string value, so item types exposing the path under different names are handled
    ''' alike.
    ''' </summary>
    Private Function TryGetPathFromCollectionItem(entry As Object) As String
        If entry Is Nothing Then Return Nothing

        Dim entryType As Type = entry.GetType()
        Dim propertyNames() As String = {"SourcePath", "FullPath", "FilePath", "Path", "OriginalPath"}

        For Each propertyName As String In propertyNames
            Dim propertyInfo As Reflection.PropertyInfo = entryType.GetProperty(propertyName)
            If propertyInfo Is Nothing Then Continue For

            Dim value As String = TryCast(propertyInfo.GetValue(entry), String)
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Examples for "C:\Docs\Report.pdf": keeping the extension gives "Report.pdf.hcf", hiding it
    ''' gives "Report.hcf", and encrypted names give a generated name ending in ".hcf"; the folder
    ''' is the source folder unless the custom folder is chosen.
    ''' </summary>
    Private Function BuildOutputPathForSingleFile(sourceFile As String, encryptNames As Boolean, keepOriginalExtension As Boolean, useCustomFolder As Boolean, outputFolderText As String) As String
        Dim resolvedOutputFolder As String
        If useCustomFolder Then
            resolvedOutputFolder = outputFolderText
            If String.IsNullOrWhiteSpace(resolvedOutputFolder) Then
                Throw New InvalidOperationException("Bitte einen Ausgabeordner wählen.")
            End If
        Else
            resolvedOutputFolder = IO.Path.GetDirectoryName(sourceFile)
        End If

        Dim outFileName As String
        If encryptNames Then
            outFileName = Helpers.FileNameGenerator.CreateRandomFileName(16, ".hcf")
        ElseIf keepOriginalExtension Then
            outFileName = IO.Path.GetFileName(sourceFile) & ".hcf"
        Else
            outFileName = IO.Path.GetFileNameWithoutExtension(sourceFile) & ".hcf"
        End If

        Dim outPath = IO.Path.Combine(resolvedOutputFolder, outFileName)
        Return EnsureUniquePath(outPath)
    End Function

    ''' <summary>
    ''' Appends _1, _2, and so on before the extension until a free name is found. Example: with
    ''' "a.hcf" and "a_1.hcf" present, it returns "a_2.hcf".
    ''' </summary>
    Private Function EnsureUniquePath(pathValue As String) As String
        If Not IO.File.Exists(pathValue) Then Return pathValue

        Dim folder As String = IO.Path.GetDirectoryName(pathValue)
        Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(pathValue)
        Dim extension As String = IO.Path.GetExtension(pathValue)
        Dim duplicateNumber As Integer = 1

        Do
            Dim candidate As String = IO.Path.Combine(folder, $"{fileNameWithoutExtension}_{duplicateNumber}{extension}")
            If Not IO.File.Exists(candidate) Then Return candidate
            duplicateNumber += 1
        Loop
    End Function

    ''' <summary>
    ''' Reads the selected pass count from a ComboBoxItem's content or from the item text; no
    ''' selection means one pass.
    ''' </summary>
    Private Function GetOverwritePassCount() As Integer
        If cmbOverwritePasses Is Nothing OrElse cmbOverwritePasses.SelectedItem Is Nothing Then Return 1

        Dim selectedItem = TryCast(cmbOverwritePasses.SelectedItem, ComboBoxItem)
        If selectedItem IsNot Nothing Then
            Dim selectedValue = Convert.ToString(selectedItem.Content)
            Return ParseOverwritePassCount(selectedValue)
        End If

        Return ParseOverwritePassCount(cmbOverwritePasses.SelectedItem.ToString())
    End Function

    ''' <summary>
    ''' Keeps only the digits of the text. Examples: "3 Durchgänge" gives 3, "" gives 1, "0" gives
    ''' 1.
    ''' </summary>
    Private Function ParseOverwritePassCount(value As String) As Integer
        If String.IsNullOrWhiteSpace(value) Then Return 1

        Dim digits As String = New String(value.Where(Function(c) Char.IsDigit(c)).ToArray())
        Dim parsed As Integer
        If Integer.TryParse(digits, parsed) AndAlso parsed > 0 Then
            Return parsed
        End If

        Return 1
    End Function

    ''' <summary>
    ''' With secure overwrite the overwrite routine also deletes the file; otherwise a plain delete
    ''' of an existing file.
    ''' </summary>
    Private Sub DeleteSourceFile(filePath As String, secureOverwrite As Boolean, overwritePasses As Integer)
        If secureOverwrite Then
            SecureOverwriteFile(filePath, overwritePasses)
            Return
        End If

        If IO.File.Exists(filePath) Then
            IO.File.Delete(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the file in place with random data for the given number of passes, then truncates
    ''' and deletes it. Example: a 20000-byte file is written as 8192 + 8192 + 3616 bytes per pass.
    ''' </summary>
    Private Sub SecureOverwriteFile(filePath As String, passes As Integer)
        If Not IO.File.Exists(filePath) Then Return

        If passes <= 0 Then passes = 1

        Dim fileLength As Long = New IO.FileInfo(filePath).Length
        Dim randomChunk(8191) As Byte

        Try
            Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None)
                    For passIndex As Integer = 1 To passes
                        ' Each pass starts at offset 0 so it covers the same bytes again.
                        stream.Position = 0

                        Dim remaining As Long = fileLength
                        Do While remaining > 0
                            Dim chunkSize As Integer = CInt(Math.Min(randomChunk.Length, remaining))
                            ' The full buffer is refilled, but only chunkSize bytes are written,
                            ' so the last chunk does not grow the file.
                            rng.GetBytes(randomChunk)
                            stream.Write(randomChunk, 0, chunkSize)
                            remaining -= chunkSize
                        Loop

                        ' Flush(True) pushes each pass through to the disk before the next pass
                        ' starts.
                        stream.Flush(True)
                    Next

                    ' Truncation to zero runs before the delete below.
                    stream.SetLength(0)
                End Using
            End Using
        Finally
            ' The random buffer is zeroed even when writing fails.
            HeimdallCrypto.SecureZero(randomChunk)
        End Try

        IO.File.Delete(filePath)
    End Sub

    ''' <summary>
    ''' Runs one encryption operation end to end: captures all options, prepares credentials, runs
    ''' the archive or single-file loop on a worker thread and reports the outcome. Errors before
    ''' the loop end in the inner Catch; per-file errors are counted and logged without stopping the
    ''' loop.
    ''' </summary>
    Private Async Sub btnStartEncryption_Click(sender As Object, e As RoutedEventArgs)
        If _operationRunning Then Return

        ' The flag is set before the first Await, so a second click on the UI thread returns at
        ' the check above.
        _operationRunning = True
        btnOpenPasswordGenerator.IsEnabled = False

        Dim operationScope As IDisposable = Nothing
        Dim sharedKey As Byte() = Nothing
        Dim sharedKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim sharedCredentialBytes As Byte() = Nothing
        Dim useLoginKey As Boolean = False
        Dim useFastMode As Boolean = False
        Dim sharedKdfId As String = Nothing

        Try
            Try
                ' The scope is disposed in the outer Finally, whether the operation succeeded or
                ' not.
                operationScope = Services.HeimdallOperationService.BeginCriticalOperation(
                    If(rbArchiveMode IsNot Nothing AndAlso rbArchiveMode.IsChecked.GetValueOrDefault(False),
                       Services.HeimdallOperationKind.CreateArchive,
                       Services.HeimdallOperationKind.EncryptFiles))

                txtStatus.Text = "Prüfe Eingaben ..."
                btnStartEncryption.IsEnabled = False
                Mouse.OverrideCursor = Cursors.Wait

                ResetProgressDisplay()
                BeginOperationLog()

                Dim archiveMode As Boolean = rbArchiveMode IsNot Nothing AndAlso rbArchiveMode.IsChecked.GetValueOrDefault(False)
                Dim singleMode As Boolean = rbSingleFileMode IsNot Nothing AndAlso rbSingleFileMode.IsChecked.GetValueOrDefault(False)

                If Not archiveMode AndAlso Not singleMode Then
                    Throw New InvalidOperationException("Bitte einen Modus wählen.")
                End If

                ' Both choices are read once, so changing the radio buttons during the run does
                ' not affect it.
                useLoginKey = ShouldUseLoginKey()
                useFastMode = ShouldUseFastMode()

                If useLoginKey Then
                    ' The credential bytes stay in memory for the whole run because maximum mode
                    ' derives a key from them for each entry; they are zeroed in Finally.
                    sharedCredentialBytes = SessionManager.GetDefaultFilePasswordBytes()
                    If sharedCredentialBytes Is Nothing OrElse sharedCredentialBytes.Length = 0 Then
                        Throw New InvalidOperationException("Im Profil ist kein Standard-Dateipasswort gespeichert.")
                    End If
                Else
                    sharedCredentialBytes = GetManualPasswordBytesOrThrow()
                End If

                ' In fast mode the key is derived once here and reused for each entry; the
                ' operation id is written to the log and passed along as the batch id.
                If useFastMode Then
                    sharedKey = BuildEntryWorkingKey(sharedCredentialBytes, sharedKdfInfo)
                    sharedKdfId = Guid.NewGuid().ToString("N")
                End If

                ' Options are copied into locals on the UI thread, because the worker thread below
                ' must not read WPF controls.
                Dim encryptNames As Boolean = chkEncryptNames IsNot Nothing AndAlso chkEncryptNames.IsChecked.GetValueOrDefault(True)
                ' A missing or indeterminate option counts as keeping the original extension.
                Dim keepOriginalExtension As Boolean = rbKeepOriginalExtension Is Nothing OrElse rbKeepOriginalExtension.IsChecked.GetValueOrDefault(True)
                Dim deleteSource As Boolean = chkDeleteSourceFiles IsNot Nothing AndAlso chkDeleteSourceFiles.IsChecked.GetValueOrDefault(False)
                Dim secureOverwrite As Boolean = chkSecureOverwrite IsNot Nothing AndAlso chkSecureOverwrite.IsChecked.GetValueOrDefault(False)
                Dim overwritePassCount As Integer = GetOverwritePassCount()

                If archiveMode Then
                    ' Archive mode takes only File entries from a copied list. Folders are not
                    ' expanded, and later changes to the collection do not affect the running
                    ' loop.
                    Dim sourceItems = GetSourceItemsSnapshot()
                    If sourceItems Is Nothing OrElse sourceItems.Count = 0 Then
                        Throw New InvalidOperationException("Es sind keine Dateien zur Verschlüsselung vorhanden.")
                    End If

                    Dim outputFolder As String = If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())
                    Dim archiveNameInput As String = If(txtArchiveName Is Nothing, String.Empty, txtArchiveName.Text.Trim())
                    Dim stripSystemPath As Boolean = chkStripSystemPath IsNot Nothing AndAlso chkStripSystemPath.IsChecked.GetValueOrDefault(False)
                    Dim concealArchiveName As Boolean = chkConcealArchiveName IsNot Nothing AndAlso chkConcealArchiveName.IsChecked.GetValueOrDefault(False)
                    Dim archiveOutputFile As String = BuildArchiveOutputPath(outputFolder, archiveNameInput, concealArchiveName)
                    Dim archiveId As String = Guid.NewGuid().ToString("N")
                    ' With concealment the readable name comes from the user's input; otherwise it
                    ' is the physical file name, which may carry a _1 suffix from
                    ' EnsureUniquePath.
                    Dim archiveDisplayName As String = If(concealArchiveName, NormalizeArchiveFileName(archiveNameInput), IO.Path.GetFileName(archiveOutputFile))

                    ' The write test runs on the folder of the final archive path before anything
                    ' is created there.
                    EnsureOutputFolderWritable(IO.Path.GetDirectoryName(archiveOutputFile))

                    Dim totalCount As Integer = sourceItems.Count
                    Dim successCount As Integer = 0
                    Dim errorCount As Integer = 0

                    txtStatus.Text = $"Starte Archiverstellung mit {FormatFileCount(totalCount)} ..."
                    ShowProgressDisplay("Archiv wird erstellt ...", If(totalCount <= 1, "1 Datei wird verarbeitet ...", $"0 von {totalCount} Dateien verarbeitet"), totalCount)
                    ' The operation id line is Nothing outside fast mode and is filtered out
                    ' before logging.
                    AddLogLines({
                                $"Archiverstellung gestartet. Dateien: {totalCount}",
                                $"Schutzmodus: {GetProtectionModeLogText(useFastMode, useLoginKey)}",
                                If(String.IsNullOrWhiteSpace(sharedKdfId), Nothing, $"Vorgangs-ID: {sharedKdfId}"),
                                $"Archivziel: {archiveOutputFile}",
                                String.Empty
                    }.Where(Function(line) line IsNot Nothing).ToList())

                    ' The loop runs on a pool thread; each Dispatcher.Invoke blocks it until the
                    ' UI update is done, so UI messages stay in order with the work.
                    Await Task.Run(
                    Sub()
                        Dim currentIndex As Integer = 0
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(archiveOutputFile))

                        ' The archive is written through one stream opened once; each entry is
                        ' appended to it in collection order.
                        Using targetStream As New IO.FileStream(archiveOutputFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                            For Each sourceItem In sourceItems
                                currentIndex += 1

                                Dim fileDisplayName As String = "-"
                                Dim fileSizeText As String = "-"
                                Dim writeKdfLog As String = "-"
                                ' Per-entry failures are caught here, so one bad file does not
                                ' abort the archive.
                                Try
                                    If sourceItem Is Nothing OrElse String.IsNullOrWhiteSpace(sourceItem.SourcePath) Then
                                        Throw New InvalidOperationException("Ungültiger Sammeleintrag.")
                                    End If

                                    If Not IO.File.Exists(sourceItem.SourcePath) Then
                                        Throw New IO.FileNotFoundException("Quelldatei nicht gefunden.", sourceItem.SourcePath)
                                    End If

                                    Dim storedPath As String = BuildStoredPath(sourceItem.SourcePath, stripSystemPath)
                                    Dim entryMetadata = BuildArchiveEntryMetadata(sourceItem.SourcePath, storedPath, sharedKdfId, archiveId, archiveDisplayName)
                                    ' The log shows the stored path, which is how the entry is
                                    ' named inside the archive.
                                    fileDisplayName = storedPath
                                    fileSizeText = FormatByteSize(New IO.FileInfo(sourceItem.SourcePath).Length)

                                    Me.Dispatcher.Invoke(Sub()
                                                             txtStatus.Text = $"[{currentIndex}/{totalCount}] Starte: {IO.Path.GetFileName(sourceItem.SourcePath)}"
                                                             UpdateProgressDisplay("Archiv wird erstellt ...", If(totalCount <= 1, $"Datei wird verarbeitet: {IO.Path.GetFileName(sourceItem.SourcePath)}", $"{currentIndex} von {totalCount} Dateien verarbeitet"), currentIndex, totalCount)
                                                             AddLogLines(Helpers.OperationLogHelper.BuildEntryLines(currentIndex, totalCount, fileDisplayName, fileSizeText, "-", "gestartet", False))
                                                         End Sub)

                                    Dim entryWorkingKey As Byte() = Nothing
                                    Dim entryKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
                                    Try
                                        ' The key and header are built per entry; in fast mode
                                        ' this is the shared key, in maximum mode a new
                                        ' derivation.
                                        entryWorkingKey = BuildEntryWorkingKeyForMode(useLoginKey, useFastMode, sharedKey, sharedKdfInfo, sharedCredentialBytes, entryKdfInfo)
                                        writeKdfLog = BuildWriteKdfLogText(useLoginKey, useFastMode)
                                        HeimdallCrypto.AppendEncryptedFileToStream(
                                        sourceItem.SourcePath,
                                        targetStream,
                                        entryWorkingKey,
                                        HeimdallCrypto.TypeFlags.FileData,
                                        entryMetadata,
                                        entryKdfInfo)
                                    Finally
                                        ' The shared fast-mode key must not be zeroed here, since
                                        ' later entries still use it.
                                        If Not useFastMode Then
                                            HeimdallCrypto.SecureZero(entryWorkingKey)
                                        End If
                                    End Try

                                    ' The source is deleted right after its entry is appended,
                                    ' before the archive stream is closed.
                                    If deleteSource Then
                                        DeleteSourceFile(sourceItem.SourcePath, secureOverwrite, overwritePassCount)
                                    End If

                                    ' successCount and errorCount are the outer locals captured by
                                    ' the lambda, so the UI thread sees their final values after
                                    ' the Await.
                                    successCount += 1
                                    Me.Dispatcher.Invoke(Sub()
                                                             txtStatus.Text = $"[{currentIndex}/{totalCount}] Archiviert: {IO.Path.GetFileName(sourceItem.SourcePath)}"
                                                             UpdateProgressDisplay("Archiv wird erstellt ...", If(totalCount <= 1, $"Datei verarbeitet: {IO.Path.GetFileName(sourceItem.SourcePath)}", $"{currentIndex} von {totalCount} Dateien verarbeitet"), currentIndex, totalCount)
                                                             AddLogLines(Helpers.OperationLogHelper.BuildEntryUpdateLines(writeKdfLog, "OK", True))
                                                         End Sub)
                                Catch ex As Exception
                                    errorCount += 1
                                    Me.Dispatcher.Invoke(Sub()
                                                             Dim failedName As String = IO.Path.GetFileName(If(sourceItem?.SourcePath, String.Empty))
                                                             txtStatus.Text = $"[{currentIndex}/{totalCount}] Fehler bei: {failedName}"
                                                             UpdateProgressDisplay("Archiv wird erstellt ...", If(totalCount <= 1, $"Fehler bei Datei: {failedName}", $"{currentIndex} von {totalCount} Dateien verarbeitet"), currentIndex, totalCount)
                                                             ' If the failure happened before the stored path was
                                                             ' known, the source path or an index label is used
                                                             ' as the error's output field.
                                                             If fileDisplayName = "-" Then fileDisplayName = If(sourceItem?.SourcePath, $"Archiveintrag {currentIndex}")
                                                             RegisterOperationError(currentIndex, totalCount, If(sourceItem?.SourcePath, String.Empty), fileDisplayName, ex.Message)
                                                             AddLogLines(Helpers.OperationLogHelper.BuildEntryUpdateLines(writeKdfLog, Helpers.OperationLogHelper.StatusError(ex.Message), True))
                                                         End Sub)
                                End Try
                            Next
                        End Using

                        ' An archive file that received no data because no entry succeeded is
                        ' removed.
                        If successCount = 0 AndAlso IO.File.Exists(archiveOutputFile) AndAlso New IO.FileInfo(archiveOutputFile).Length = 0 Then
                            IO.File.Delete(archiveOutputFile)
                        End If
                    End Sub)

                    ' Three outcomes: no errors, no successes, or mixed. Example: 5 files with 3
                    ' successes and 2 errors gives the partial result with warning colours.
                    If errorCount = 0 Then
                        txtStatus.Text = $"Archiv abgeschlossen. {FormatFileCount(successCount)} erfolgreich geschrieben."
                        CompleteProgressDisplay("Archiv abgeschlossen", $"{FormatFileCount(successCount)} erfolgreich verarbeitet", True)
                    ElseIf successCount = 0 Then
                        txtStatus.Text = $"Archiv fehlgeschlagen. {FormatFileCount(errorCount)} konnten nicht verarbeitet werden."
                        CompleteProgressDisplay("Archiv fehlgeschlagen", $"Keine Datei konnte verarbeitet werden. Fehler: {errorCount}", False)
                    Else
                        txtStatus.Text = $"Archiv teilweise abgeschlossen. Erfolgreich: {successCount}, Fehler: {errorCount}"
                        CompletePartialProgressDisplay("Archiv teilweise abgeschlossen", $"Erfolgreich: {successCount} | Fehler: {errorCount}")
                    End If
                Else
                    ' Single-file mode expands folders from the collection, unlike archive mode.
                    Dim sourceFiles = GetSourceFilesFromCollection()
                    If sourceFiles Is Nothing OrElse sourceFiles.Count = 0 Then
                        Throw New InvalidOperationException("Es sind keine Dateien zur Verschlüsselung vorhanden.")
                    End If

                    Dim useCustomFolder As Boolean = rbSingleOutputCustomFolder IsNot Nothing AndAlso rbSingleOutputCustomFolder.IsChecked.GetValueOrDefault(False)
                    Dim outputFolderText As String = If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())
                    ' The write test is only needed for a custom folder; output next to the source
                    ' uses each file's own folder.
                    If useCustomFolder Then EnsureOutputFolderWritable(outputFolderText)

                    Dim totalCount As Integer = sourceFiles.Count
                    Dim successCount As Integer = 0
                    Dim errorCount As Integer = 0

                    txtStatus.Text = $"Starte Verschlüsselung von {FormatFileCount(totalCount)} ..."
                    ShowProgressDisplay("Verschlüsselung läuft ...", If(totalCount <= 1, "1 Datei wird verarbeitet ...", $"0 von {totalCount} Dateien verarbeitet"), totalCount)
                    AddLogLines({
                                $"Verarbeitung gestartet. Dateien: {totalCount}",
                                $"Schutzmodus: {GetProtectionModeLogText(useFastMode, useLoginKey)}",
                                If(String.IsNullOrWhiteSpace(sharedKdfId), Nothing, $"Vorgangs-ID: {sharedKdfId}"),
                                String.Empty
                    }.Where(Function(line) line IsNot Nothing).ToList())

                    Await Task.Run(
                    Sub()
                        Dim current As Integer = 0
                        For Each sourceFile In sourceFiles
                            current += 1

                            Dim outPath As String = "-"
                            Dim fileSizeText As String = "-"
                            Dim writeKdfLog As String = "-"
                            Try
                                ' Built first so an error record can name the intended output
                                ' path; it stays "-" when building it failed.
                                outPath = BuildOutputPathForSingleFile(sourceFile, encryptNames, keepOriginalExtension, useCustomFolder, outputFolderText)
                                fileSizeText = If(IO.File.Exists(sourceFile), FormatByteSize(New IO.FileInfo(sourceFile).Length), "-")

                                Me.Dispatcher.Invoke(Sub()
                                                         txtStatus.Text = $"[{current}/{totalCount}] Starte: {IO.Path.GetFileName(sourceFile)}"
                                                         UpdateProgressDisplay("Verschlüsselung läuft ...", If(totalCount <= 1, $"Datei wird verarbeitet: {IO.Path.GetFileName(sourceFile)}", $"{current} von {totalCount} Dateien verarbeitet"), current, totalCount)
                                                         AddLogLines(Helpers.OperationLogHelper.BuildEntryLines(current, totalCount, outPath, fileSizeText, "-", "gestartet", False))
                                                     End Sub)

                                ' The output folder is created when missing, for the custom folder
                                ' as well as the source folder.
                                Dim outDir As String = IO.Path.GetDirectoryName(outPath)
                                If Not String.IsNullOrWhiteSpace(outDir) Then IO.Directory.CreateDirectory(outDir)

                                Dim entryWorkingKey As Byte() = Nothing
                                Dim entryKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
                                Try
                                    entryWorkingKey = BuildEntryWorkingKeyForMode(useLoginKey, useFastMode, sharedKey, sharedKdfInfo, sharedCredentialBytes, entryKdfInfo)
                                    writeKdfLog = BuildWriteKdfLogText(useLoginKey, useFastMode)
                                    ' The encrypted-names flag and the operation id go to the
                                    ' crypto call along with the per-entry key and header.
                                    HeimdallCrypto.EncryptFile(sourceFile, outPath, entryWorkingKey, HeimdallCrypto.TypeFlags.FileData, encryptNames, entryKdfInfo, sharedKdfId)
                                Finally
                                    If Not useFastMode Then
                                        HeimdallCrypto.SecureZero(entryWorkingKey)
                                    End If
                                End Try

                                ' The source is deleted only after EncryptFile returned without an
                                ' exception.
                                If deleteSource Then DeleteSourceFile(sourceFile, secureOverwrite, overwritePassCount)

                                successCount += 1
                                Me.Dispatcher.Invoke(Sub()
                                                         txtStatus.Text = $"[{current}/{totalCount}] Verschlüsselt: {IO.Path.GetFileName(sourceFile)}"
                                                         UpdateProgressDisplay("Verschlüsselung läuft ...", If(totalCount <= 1, $"Datei verarbeitet: {IO.Path.GetFileName(sourceFile)}", $"{current} von {totalCount} Dateien verarbeitet"), current, totalCount)
                                                         AddLogLines(Helpers.OperationLogHelper.BuildEntryUpdateLines(writeKdfLog, "OK", True))
                                                     End Sub)
                            Catch ex As Exception
                                errorCount += 1
                                Me.Dispatcher.Invoke(Sub()
                                                         txtStatus.Text = $"[{current}/{totalCount}] Fehler bei: {IO.Path.GetFileName(sourceFile)}"
                                                         UpdateProgressDisplay("Verschlüsselung läuft ...", If(totalCount <= 1, $"Fehler bei Datei: {IO.Path.GetFileName(sourceFile)}", $"{current} von {totalCount} Dateien verarbeitet"), current, totalCount)
                                                         RegisterOperationError(current, totalCount, sourceFile, outPath, ex.Message)
                                                         AddLogLines(Helpers.OperationLogHelper.BuildEntryUpdateLines(writeKdfLog, Helpers.OperationLogHelper.StatusError(ex.Message), True))
                                                     End Sub)
                            End Try
                        Next
                    End Sub)

                    If errorCount = 0 Then
                        txtStatus.Text = $"Verschlüsselung abgeschlossen. {FormatFileCount(successCount)} erfolgreich verschlüsselt."
                        CompleteProgressDisplay("Verschlüsselung abgeschlossen", $"{FormatFileCount(successCount)} erfolgreich verarbeitet", True)
                    ElseIf successCount = 0 Then
                        txtStatus.Text = $"Verschlüsselung fehlgeschlagen. {FormatFileCount(errorCount)} konnten nicht verarbeitet werden."
                        CompleteProgressDisplay("Verschlüsselung fehlgeschlagen", $"Keine Datei konnte verarbeitet werden. Fehler: {errorCount}", False)
                    Else
                        txtStatus.Text = $"Verschlüsselung teilweise abgeschlossen. Erfolgreich: {successCount}, Fehler: {errorCount}"
                        CompletePartialProgressDisplay("Verschlüsselung teilweise abgeschlossen", $"Erfolgreich: {successCount} | Fehler: {errorCount}")
                    End If
                End If

                ' Refreshes the start zone and summary after the run, since deletions may have
                ' changed the collected files.
                UpdateUiState()
                UpdateSummary()
            Catch ex As Exception
                txtStatus.Text = ex.Message
                CompleteProgressDisplay("Verarbeitung abgebrochen", ex.Message, False)
                LogService.Add("FEHLER beim Starten der Verschlüsselung: " & ex.Message)
            Finally
                ' Restores the button and cursor and zeroes the shared key and credential bytes on
                ' success and failure alike.
                btnStartEncryption.IsEnabled = True
                Mouse.OverrideCursor = Nothing
                HeimdallCrypto.SecureZero(sharedKey)
                HeimdallCrypto.SecureZero(sharedCredentialBytes)
            End Try
        Finally
            ' Outer Finally so the running flag, the generator button and the operation scope are
            ' restored even if the inner Finally throws.
            _operationRunning = False
            btnOpenPasswordGenerator.IsEnabled = True
            If operationScope IsNot Nothing Then
                operationScope.Dispose()
            End If
        End Try
    End Sub

    Private Sub collectionView_Loaded(sender As Object, e As RoutedEventArgs)
        ' Keine Logik nötig; der Filter wird im Konstruktor gesetzt.
    End Sub

    ''' <summary>
    ''' Record of a failed entry, filled by RegisterOperationError and rendered by RenderErrorLog;
    ''' TotalCount 0 makes the header leave out the total.
    ''' </summary>
    Private NotInheritable Class OperationErrorInfo
        Public Property CurrentIndex As Integer
        Public Property TotalCount As Integer
        Public Property SourcePath As String
        Public Property OutputPath As String
        Public Property Message As String
    End Class

End Class
