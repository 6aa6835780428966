' Drives a WPF view that decrypts a collected list of encrypted files with either the profile's
' stored default file password or a typed password. Each result is written next to its source or
' into one chosen folder, and the sources can optionally be deleted or overwritten. The start
' handler reads every setting on the UI thread, then runs a per-file loop on a worker task: read
' the header, reuse or derive a 32-byte key, decrypt into a temporary file and rename it into
' place, sending UI updates back through Dispatcher.Invoke. A per-run cache keyed by KDF
' parameters and salt lets files that share a header skip repeated derivation. Around this sit a
' capped live log with an errors-only view, a progress panel, a start zone that names the first
' missing input, and a timer-driven animation that collapses the collector row.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class DecryptView

    ''' <summary>
    ''' Set at the start of the decrypt click and cleared only in its innermost Finally; a second
    ''' click while it is True returns at once, so two runs never overlap.
    ''' </summary>
    Private _operationRunning As Boolean
    ''' <summary>
    ''' The button that opened the help slider, so focus can go back to it when the slider closes;
    ''' Nothing when help was opened by a sender that is not a Button.
    ''' </summary>
    Private _lastHelpButton As Button
    ''' <summary>
    ''' Guard flags (this one and the next) keep repeated Loaded events from attaching the same
    ''' handlers twice, and let Unloaded remove only what was actually added.
    ''' </summary>
    Private _collectionHandlerRegistered As Boolean = False
    Private _logHandlerRegistered As Boolean = False
    Private _progressDisplay As Helpers.ProgressDisplayHelper
    ''' <summary>
    ''' Logical state of the collector row; it flips when an animation starts, not when it ends, so
    ''' the toggle button shows the target state while the rows are still moving.
    ''' </summary>
    Private _isCollectorCollapsed As Boolean = False
    ''' <summary>
    ''' Non-Nothing only while an animation runs; StopCollectorAnimation detaches and clears it.
    ''' </summary>
    Private _collectorAnimationTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Start time and start/target pixel heights of the running animation; each tick interpolates
    ''' between these four heights using the elapsed time.
    ''' </summary>
    Private _collectorAnimationStart As DateTime
    Private _collectorStartHeight As Double
    Private _collectorTargetHeight As Double
    Private _logStartHeight As Double
    Private _logTargetHeight As Double
    ''' <summary>
    ''' Pixel height of the collapsed collector row, also the minimum for both rows while animating
    ''' and part of the "too small to animate" test.
    ''' </summary>
    Private Const CollectorCollapsedHeight As Double = 80
    Private Const CollectorAnimationMilliseconds As Double = 220
    ''' <summary>
    ''' Upper bound on keys kept per run; adding beyond it wipes and drops the oldest inserted
    ''' entry.
    ''' </summary>
    Private Const MaxDecryptKdfCacheEntries As Integer = 10
    ''' <summary>
    ''' Limit for both the backing list and the ListBox items; the oldest lines are removed first.
    ''' </summary>
    Private Const MaxLiveLogLines As Integer = 500
    ''' <summary>
    ''' Backing store of the full log, kept up to date even while the ListBox shows errors only, so
    ''' switching back can rebuild the list.
    ''' </summary>
    Private ReadOnly _liveLogLines As New List(Of String)
    ''' <summary>
    ''' Failures of the current run; cleared when a run starts or the log is cleared, and counted on
    ''' the errors button.
    ''' </summary>
    Private ReadOnly _operationErrors As New List(Of OperationErrorInfo)
    Private _showErrorsOnly As Boolean = False

    ''' <summary>
    ''' One failed file as shown in the errors-only view; null strings are stored as empty strings
    ''' by RegisterOperationError.
    ''' </summary>
    Private NotInheritable Class OperationErrorInfo
        Public Property CurrentIndex As Integer
        Public Property TotalCount As Integer
        Public Property SourcePath As String
        Public Property OutputPath As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' A derived key together with the header KDF parameters and salt it came from; an entry
    ''' applies to another file only when all of these match.
    ''' </summary>
    Private NotInheritable Class DecryptKdfCacheEntry
        Public Property KdfName As String
        Public Property MemoryKiB As Integer
        Public Property Iterations As Integer
        Public Property Parallelism As Integer
        Public Property Salt As Byte()
        Public Property Key As Byte()
        Public Property BatchId As String

        ''' <summary>
        ''' Returns False for any header that is not in direct-password mode, so files of other key
        ''' modes never pick up a cached key; the KDF name compares case-insensitively, numeric
        ''' parameters and salt bytes compare exactly.
        ''' </summary>
        Public Function Matches(header As HeimdallCrypto.HeaderInfo) As Boolean
            If header Is Nothing Then Return False
            If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Return False

            Return String.Equals(KdfName, header.KdfName, StringComparison.OrdinalIgnoreCase) AndAlso
                   MemoryKiB = header.KdfMemoryKiB AndAlso
                   Iterations = header.KdfIterations AndAlso
                   Parallelism = header.KdfParallelism AndAlso
                   DecryptView.ByteArraysEqual(Salt, header.KdfSalt)
        End Function
    End Class

    ''' <summary>
    ''' InitializeComponent must run first because the named controls used below exist only
    ''' afterwards; ResetProgressDisplay needs the helper created on the line before it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If collectionView IsNot Nothing Then
            collectionView.FilterMode = DataCollectionView.CollectionFilterMode.DecryptInput
        End If
        _progressDisplay = New Helpers.ProgressDisplayHelper(bdProgressPanel, txtProgressHeader, txtProgressDetail, prgProcessing)
        ResetProgressDisplay()
    End Sub

    ''' <summary>
    ''' Remembers the sender before showing the help page so the Closed handler can put focus back
    ''' on the button that opened it.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        DecryptHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub KeyPasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Decrypt/SchluesselUndPasswort.json")
    End Sub

    Private Sub KeyDerivationHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Decrypt/Schluesselableitung.json")
    End Sub

    Private Sub OutputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Decrypt/Ausgabe.json")
    End Sub

    Private Sub DeleteHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Decrypt/Loeschen.json")
    End Sub

    Private Sub DecryptHelpSlider_Closed(sender As Object, e As System.EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Loaded can fire again after the view is unloaded and reloaded, so each subscription is
    ''' guarded by its flag; the Update calls then bring controls, summary, toggle and filter
    ''' buttons in line with the current state.
    ''' </summary>
    Private Sub DecryptView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If collectionView IsNot Nothing AndAlso Not _collectionHandlerRegistered Then
            AddHandler collectionView.CollectionChanged, AddressOf CollectionView_CollectionChanged
            AddHandler collectionView.ToggleRequested, AddressOf CollectionView_ToggleRequested
            _collectionHandlerRegistered = True
        End If

        If Not _logHandlerRegistered Then
            AddHandler LogService.LogAdded, AddressOf OnLogAdded
            _logHandlerRegistered = True
        End If

        ' Picks the initial credential radio button through the shared helper before the state and
        ' summary are computed from it.
        Helpers.CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginKey, rbUseManualPassword)
        ApplyStaticToolTips()
        UpdateFooterVersion()
        UpdateUiState()
        UpdateSummary()
        UpdateCollectorToggleButton()
        UpdateLogFilterButtons()
    End Sub

    ''' <summary>
    ''' Detaches the collection and log handlers and stops any running animation, so no timer ticks
    ''' or log events reach the view while it is out of the tree.
    ''' </summary>
    Private Sub DecryptView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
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
    ''' Nothing when the collection control is absent; every caller checks for that before reading
    ''' counts or items.
    ''' </summary>
    Public ReadOnly Property CollectionSession As Services.CollectionSession
        Get
            Return If(collectionView Is Nothing, Nothing, collectionView.CollectionSession)
        End Get
    End Property

    Private Sub CollectionView_CollectionChanged(sender As Object, e As EventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub CollectionView_ToggleRequested(sender As Object, e As EventArgs)
        ToggleCollectorCollapsed()
    End Sub

    ''' <summary>
    ''' Animates the collector and log rows between collapsed and expanded heights. If the grid
    ''' cannot hold two collapsed-height rows plus the spacer, it only switches state and applies
    ''' the final layout. Example: grid 600 px, spacer 12 gives a threshold of 172, so it animates;
    ''' collapsing targets collector 80 and log max(80, 600−12−80) = 508.
    ''' </summary>
    Private Sub ToggleCollectorCollapsed()
        If grdLeftSide Is Nothing OrElse rowCollector Is Nothing OrElse rowLog Is Nothing Then Return

        Dim targetCollapsed As Boolean = Not _isCollectorCollapsed
        Dim grid = grdLeftSide
        Dim currentAvailableHeight As Double = grid.ActualHeight
        ' Falls back to the 12 px that ApplyCollectorLayoutInstant gives the spacer when the
        ' spacer row is missing.
        Dim currentSpacerHeight As Double = If(rowCollectorSpacer Is Nothing, 12, Math.Max(0, rowCollectorSpacer.ActualHeight))

        If currentAvailableHeight <= CollectorCollapsedHeight + currentSpacerHeight + CollectorCollapsedHeight Then
            _isCollectorCollapsed = targetCollapsed
            ApplyCollectorLayoutInstant()
            UpdateCollectorToggleButton()
            Return
        End If

        ' Any running animation is stopped first so two timers never drive the rows at once.
        StopCollectorAnimation()
        _collectorStartHeight = Math.Max(0, rowCollector.ActualHeight)
        _logStartHeight = Math.Max(0, rowLog.ActualHeight)
        If targetCollapsed Then
            _collectorTargetHeight = CollectorCollapsedHeight
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, currentAvailableHeight - currentSpacerHeight - _collectorTargetHeight)
        Else
            ' Expanding splits the free height 3.2 : 1.2 to match the star sizes of the final
            ' layout. Example: 588 px available gives collector 588×3.2/4.4 ≈ 427.6 and log ≈
            ' 160.4, each held at 80 or more.
            Dim available As Double = Math.Max(0, currentAvailableHeight - currentSpacerHeight)
            _collectorTargetHeight = Math.Max(CollectorCollapsedHeight, available * (3.2 / 4.4))
            _logTargetHeight = Math.Max(CollectorCollapsedHeight, available - _collectorTargetHeight)
        End If

        ' Rows are fixed to their current pixel heights first because star sizes cannot be
        ' interpolated; the end of the animation puts star sizing back.
        rowCollector.Height = New System.Windows.GridLength(_collectorStartHeight, GridUnitType.Pixel)
        rowLog.Height = New System.Windows.GridLength(_logStartHeight, GridUnitType.Pixel)
        _isCollectorCollapsed = targetCollapsed
        UpdateCollectorToggleButton()

        ' A 16 ms interval gives about 60 updates for the 220 ms run; progress comes from the
        ' clock, so late ticks skip ahead rather than stretching the animation.
        _collectorAnimationStart = Date.Now
        _collectorAnimationTimer = New System.Windows.Threading.DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(16)
        }
        AddHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
        _collectorAnimationTimer.Start()
    End Sub

    ''' <summary>
    ''' Each tick turns elapsed time into progress clamped to 0..1 and applies a cubic ease-out,
    ''' 1−(1−p)³. Example: at 110 ms p = 0.5 and eased = 0.875, so each row has covered 87.5% of its
    ''' distance.
    ''' </summary>
    Private Sub CollectorAnimation_Tick(sender As Object, e As EventArgs)
        Dim elapsedMilliseconds As Double = (Date.Now - _collectorAnimationStart).TotalMilliseconds
        Dim progress As Double = Math.Min(1, Math.Max(0, elapsedMilliseconds / CollectorAnimationMilliseconds))
        Dim eased As Double = 1 - Math.Pow(1 - progress, 3)
        Dim collectorHeight As Double = _collectorStartHeight + (_collectorTargetHeight - _collectorStartHeight) * eased
        Dim logHeight As Double = _logStartHeight + (_logTargetHeight - _logStartHeight) * eased
        rowCollector.Height = New System.Windows.GridLength(Math.Max(0, collectorHeight), GridUnitType.Pixel)
        rowLog.Height = New System.Windows.GridLength(Math.Max(0, logHeight), GridUnitType.Pixel)

        ' At the end the timer stops and the pixel heights are replaced by the state's final
        ' sizes, so the rows keep resizing with the window afterwards.
        If progress >= 1 Then
            StopCollectorAnimation()
            ApplyCollectorLayoutInstant()
        End If
    End Sub

    ''' <summary>
    ''' Final layout per state: collapsed pins the collector at 80 px and gives the log the rest;
    ''' expanded restores the 3.2 : 1.2 star split. The spacer is reset to 12 px in both cases.
    ''' </summary>
    Private Sub ApplyCollectorLayoutInstant()
        If rowCollector IsNot Nothing AndAlso rowLog IsNot Nothing Then
            If _isCollectorCollapsed Then
                rowCollector.Height = New System.Windows.GridLength(CollectorCollapsedHeight, GridUnitType.Pixel)
                rowLog.Height = New System.Windows.GridLength(1, GridUnitType.Star)
            Else
                rowCollector.Height = New System.Windows.GridLength(3.2, GridUnitType.Star)
                rowLog.Height = New System.Windows.GridLength(1.2, GridUnitType.Star)
            End If

            If rowCollectorSpacer IsNot Nothing Then
                rowCollectorSpacer.Height = New System.Windows.GridLength(12, GridUnitType.Pixel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handler before stopping so no queued tick runs the interpolation again; does
    ''' nothing when no animation exists.
    ''' </summary>
    Private Sub StopCollectorAnimation()
        If _collectorAnimationTimer IsNot Nothing Then
            RemoveHandler _collectorAnimationTimer.Tick, AddressOf CollectorAnimation_Tick
            _collectorAnimationTimer.Stop()
            _collectorAnimationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Hands the state to the collection control, which owns the toggle button.
    ''' </summary>
    Private Sub UpdateCollectorToggleButton()
        If collectionView IsNot Nothing Then
            collectionView.SetToggleState(_isCollectorCollapsed)
        End If
    End Sub

    ''' <summary>
    ''' Log events may arrive on any thread; they are re-run synchronously on the UI thread before
    ''' touching the list, and a null message becomes an empty line.
    ''' </summary>
    Private Sub OnLogAdded(message As String)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() OnLogAdded(message))
            Return
        End If
        AddLiveLogLine(If(message, String.Empty), True)
    End Sub

    ''' <summary>
    ''' Adds a batch and scrolls once at the end instead of per line. Off the UI thread the lines
    ''' are copied with ToList first, so the enumerable is read on the calling thread before being
    ''' marshalled.
    ''' </summary>
    Private Sub AddLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Return
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() AddLogLines(lines.ToList()))
            Return
        End If

        For Each line In lines
            AddLiveLogLine(If(line, String.Empty), False)
        Next
        If Not _showErrorsOnly Then ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Appends to the backing list and, when the full log is visible, to the ListBox; both are
    ''' trimmed from the front to 500 lines. Example: at 500 lines, one more drops the first line in
    ''' both. In errors-only mode only the backing list grows, and RenderLiveLog replays it later.
    ''' </summary>
    Private Sub AddLiveLogLine(line As String, Optional scrollAfterAdd As Boolean = True)
        Dim safeLine As String = If(line, String.Empty)
        _liveLogLines.Add(safeLine)
        Do While _liveLogLines.Count > MaxLiveLogLines
            _liveLogLines.RemoveAt(0)
        Loop

        If Not _showErrorsOnly AndAlso lstLog IsNot Nothing Then
            lstLog.Items.Add(safeLine)
            Do While lstLog.Items.Count > MaxLiveLogLines
                lstLog.Items.RemoveAt(0)
            Loop
            If scrollAfterAdd Then ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Starts a run with no recorded errors and the full log view; earlier log lines stay in place.
    ''' </summary>
    Private Sub BeginOperationLog()
        _operationErrors.Clear()
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Records a failure and refreshes the count on the button; the errors view is rebuilt only if
    ''' it is showing now, while the full view gets its lines from the caller's AddLogLines.
    ''' </summary>
    Private Sub RegisterOperationError(currentIndex As Integer, totalCount As Integer, sourcePath As String, outputPath As String, message As String)
        _operationErrors.Add(New OperationErrorInfo With {
            .CurrentIndex = currentIndex,
            .TotalCount = totalCount,
            .SourcePath = If(sourcePath, String.Empty),
            .OutputPath = If(outputPath, String.Empty),
            .Message = If(message, String.Empty)
        })
        UpdateLogFilterButtons()
        If _showErrorsOnly Then RenderErrorLog()
    End Sub

    Private Sub btnShowAllLog_Click(sender As Object, e As RoutedEventArgs)
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Does nothing when no errors exist, so the errors-only view never opens empty.
    ''' </summary>
    Private Sub btnShowErrorLog_Click(sender As Object, e As RoutedEventArgs)
        If _operationErrors.Count = 0 Then Return
        _showErrorsOnly = True
        UpdateLogFilterButtons()
        RenderErrorLog()
    End Sub

    ''' <summary>
    ''' Bold and full opacity mark the active view; the errors button shows the current count and is
    ''' disabled at zero.
    ''' </summary>
    Private Sub UpdateLogFilterButtons()
        If btnShowAllLog IsNot Nothing Then
            btnShowAllLog.FontWeight = If(_showErrorsOnly, FontWeights.Normal, FontWeights.SemiBold)
            btnShowAllLog.Opacity = If(_showErrorsOnly, 0.72, 1)
        End If

        If btnShowErrorLog IsNot Nothing Then
            btnShowErrorLog.Content = $"Fehler ({_operationErrors.Count})"
            btnShowErrorLog.IsEnabled = (_operationErrors.Count > 0)
            btnShowErrorLog.FontWeight = If(_showErrorsOnly, FontWeights.SemiBold, FontWeights.Normal)
            btnShowErrorLog.Opacity = If(_showErrorsOnly OrElse _operationErrors.Count = 0, 1, 0.82)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the ListBox from the backing list, used at run start and when leaving the errors
    ''' view.
    ''' </summary>
    Private Sub RenderLiveLog()
        If lstLog Is Nothing Then Return
        lstLog.Items.Clear()
        For Each line In _liveLogLines
            lstLog.Items.Add(line)
        Next
        ScrollLogToEnd()
    End Sub

    ''' <summary>
    ''' Writes five lines per error: a heading with "n of total" (or just n when the total is 0),
    ''' source, output, message and a blank separator; then selects and shows the first item so the
    ''' view opens at the top.
    ''' </summary>
    Private Sub RenderErrorLog()
        If lstLog Is Nothing Then Return
        lstLog.Items.Clear()
        For Each e In _operationErrors
            If e.TotalCount > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {e.CurrentIndex} von {e.TotalCount} ***")
            Else
                lstLog.Items.Add($"*** Fehler bei Eintrag {e.CurrentIndex} ***")
            End If
            lstLog.Items.Add($"Quelle: {SafeLogText(e.SourcePath)}")
            lstLog.Items.Add($"Ausgabe: {SafeLogText(e.OutputPath)}")
            lstLog.Items.Add($"Fehler: {SafeLogText(e.Message)}")
            lstLog.Items.Add(String.Empty)
        Next
        If lstLog.Items.Count > 0 Then
            lstLog.SelectedIndex = 0
            lstLog.ScrollIntoView(lstLog.Items(0))
        End If
    End Sub

    ''' <summary>
    ''' Blank or null values show as "-"; others are trimmed.
    ''' </summary>
    Private Shared Function SafeLogText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "-"
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Scrolls at once and again at Loaded and ApplicationIdle priority: items just added may have
    ''' no container or final extent until layout has run, so the later calls reach the real end.
    ''' </summary>
    Private Sub ScrollLogToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Return
        ForceLogScrollToEnd()
        lstLog.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, New Action(Sub() ForceLogScrollToEnd()))
        lstLog.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ApplicationIdle, New Action(Sub() ForceLogScrollToEnd()))
    End Sub

    ''' <summary>
    ''' Uses several steps to reach the last item: select it, ScrollIntoView, force layout so its
    ''' container exists, bring that container into view, then push the inner ScrollViewer to the
    ''' bottom.
    ''' </summary>
    Private Sub ForceLogScrollToEnd()
        If lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Return
        Dim lastItem As Object = lstLog.Items(lstLog.Items.Count - 1)
        lstLog.SelectedItem = lastItem
        lstLog.ScrollIntoView(lastItem)
        lstLog.UpdateLayout()
        Dim lastContainer = TryCast(lstLog.ItemContainerGenerator.ContainerFromItem(lastItem), ListBoxItem)
        If lastContainer IsNot Nothing Then
            lastContainer.BringIntoView()
        End If
        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(lstLog)
        If scrollViewer IsNot Nothing Then
            scrollViewer.ScrollToBottom()
            scrollViewer.ScrollToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Clears live lines, recorded errors and errors-only mode together, then resets the button
    ''' labels.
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
    ''' A picked folder goes into the text box and state and summary are refreshed at once;
    ''' cancelling changes nothing.
    ''' </summary>
    Private Sub btnBrowseOutputFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFolderDialog With {
            .Title = "Ausgabeordner auswählen"
        }

        If dialog.ShowDialog() = True Then
            txtOutputFolder.Text = dialog.FolderName
            UpdateUiState()
            UpdateSummary()
            LogService.Add($"Ausgabeordner gesetzt: {dialog.FolderName}")
        End If
    End Sub

    ''' <summary>
    ''' Shared change handler; the text and selection variants below do the same work and differ
    ''' only in their event argument types.
    ''' </summary>
    Private Sub InputChanged(sender As Object, e As RoutedEventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Shows or hides the advanced panel; unchecking also unchecks the cache-disable option so it
    ''' never stays on while its panel is hidden.
    ''' </summary>
    Private Sub chkShowAdvancedKdf_Checked(sender As Object, e As RoutedEventArgs)
        If bdAdvancedKdfOptions Is Nothing OrElse chkShowAdvancedKdf Is Nothing Then Return
        Dim isChecked As Boolean = chkShowAdvancedKdf.IsChecked.GetValueOrDefault(False)
        bdAdvancedKdfOptions.Visibility = If(isChecked, Visibility.Visible, Visibility.Collapsed)
        If Not isChecked AndAlso chkDisableKdfCache IsNot Nothing Then chkDisableKdfCache.IsChecked = False
        UpdateSummary()
    End Sub

    Private Sub InputChangedText(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    Private Sub InputChangedSelection(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        UpdateUiState()
        UpdateSummary()
    End Sub

    ''' <summary>
    ''' Header, detail and idle status texts the helper shows when nothing is running.
    ''' </summary>
    Private Sub ResetProgressDisplay()
        _progressDisplay.Reset("Verarbeitung läuft ...", "Bitte warten ...", "Bereit")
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
    ''' Completes as success, then recolours border, header and bar with a warning brush:
    ''' BrushOperationWarning, else BrushWarning, else Goldenrod.
    ''' </summary>
    Private Sub CompletePartialProgressDisplay(headerText As String, detailText As String)
        _progressDisplay.Complete(headerText, detailText, True, Nothing)
        Dim warningBrush = TryCast(TryFindResource("BrushOperationWarning"), System.Windows.Media.Brush)
        If warningBrush Is Nothing Then warningBrush = TryCast(TryFindResource("BrushWarning"), System.Windows.Media.Brush)
        If warningBrush Is Nothing Then warningBrush = Brushes.Goldenrod
        If bdProgressPanel IsNot Nothing Then bdProgressPanel.BorderBrush = warningBrush
        If txtProgressHeader IsNot Nothing Then txtProgressHeader.Foreground = warningBrush
        If prgProcessing IsNot Nothing Then prgProcessing.Foreground = warningBrush
    End Sub

    ''' <summary>
    ''' Fixed placeholder for a file's KDF text; DecryptSingleFile replaces it through its ByRef
    ''' argument once it knows whether a key was reused or newly derived.
    ''' </summary>
    Private Function BuildReadKdfLogText(useLoginKey As Boolean) As String
        Return "Lesen: KDF-Schlüssel wird beim Lesen ermittelt"
    End Function

    ''' <summary>
    ''' Builds the five-line block for one file; blank values show as "-", and addBlankLineBefore
    ''' separates entries after the first.
    ''' </summary>
    Private Function BuildDecryptEntryLogLines(currentIndex As Integer, totalCount As Integer, outputPath As String, sizeText As String, kdfText As String, statusText As String, Optional addBlankLineBefore As Boolean = False) As List(Of String)
        Dim lines As New List(Of String)
        If addBlankLineBefore Then lines.Add(String.Empty)
        lines.Add($"*** Eintrag {currentIndex} von {totalCount} ***")
        lines.Add("Ausgabe: " & If(String.IsNullOrWhiteSpace(outputPath), "-", outputPath))
        lines.Add("Größe: " & If(String.IsNullOrWhiteSpace(sizeText), "-", sizeText))
        lines.Add("KDF-Schlüssel: " & NormalizeDecryptKdfLogText(kdfText))
        lines.Add("Status: " & If(String.IsNullOrWhiteSpace(statusText), "-", statusText))
        Return lines
    End Function

    ''' <summary>
    ''' Drops the "Lesen:" prefix that the worker puts on KDF texts. Example: "Lesen: X" becomes
    ''' "X"; blank or "-" gives "-"; text without the prefix is returned trimmed.
    ''' </summary>
    Private Function NormalizeDecryptKdfLogText(kdfText As String) As String
        If String.IsNullOrWhiteSpace(kdfText) OrElse kdfText.Trim() = "-" Then Return "-"
        Dim text As String = kdfText.Trim()
        If text.StartsWith("Lesen:", StringComparison.OrdinalIgnoreCase) Then
            Return text.Substring("Lesen:".Length).Trim()
        End If
        Return text
    End Function

    ''' <summary>
    ''' Divides by 1024 until below 1024 or TB is reached. Example: 1536 gives "1.5 KB" (decimal
    ''' sign per current culture) and 5,000,000 gives "4.77 MB"; values under 1024 keep the exact
    ''' count, such as "1023 Byte"; negatives give "-".
    ''' </summary>
    Private Function FormatByteSize(byteCount As Long) As String
        If byteCount < 0 Then Return "-"
        Dim units() As String = {"Byte", "KB", "MB", "GB", "TB"}
        Dim value As Double = byteCount
        Dim unitIndex As Integer = 0
        Do While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024
            unitIndex += 1
        Loop
        If unitIndex = 0 Then
            Return $"{byteCount} {units(unitIndex)}"
        Else
            Return $"{value:0.##} {units(unitIndex)}"
        End If
    End Function

    ''' <summary>
    ''' Tooltips are built in code so each gets a styled title and body; runs on every Loaded and
    ''' replaces the previous tooltips.
    ''' </summary>
    Private Sub ApplyStaticToolTips()
        SetHeimdallToolTip(btnShowAllLog, "Alle Protokolleinträge", "Zeigt alle Meldungen des aktuellen Protokolls an.")
        SetHeimdallToolTip(btnShowErrorLog, "Fehler anzeigen", "Zeigt nur die während des aktuellen Vorgangs erfassten Fehler an.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren", "Entfernt alle aktuell angezeigten Protokolleinträge und Fehlerhinweise.")
        SetHeimdallToolTip(rbUseLoginKey, "Profil-Standardpasswort verwenden", "Verwendet das im aktuell angemeldeten Profil hinterlegte Standard-Dateipasswort für die Entschlüsselung.")
        SetHeimdallToolTip(rbUseManualPassword, "Passwort manuell eingeben", "Entschlüsselt mit einem manuell eingegebenen Passwort, unabhängig vom aktuell angemeldeten Profil.")
        SetHeimdallToolTip(txtPassword, "Passwort", "Passwort für die manuelle Entschlüsselung. Es wird nur verwendet, wenn 'Passwort manuell eingeben' ausgewählt ist.")
        SetHeimdallToolTip(chkShowAdvancedKdf, "Erweiterte Schlüsselableitung", "Blendet zusätzliche Optionen für die Schlüsselableitung ein. Im Normalfall ist keine Änderung erforderlich.")
        SetHeimdallToolTip(chkDisableKdfCache, "Schlüssel für jede Datei neu ableiten", "Deaktiviert die automatische Wiederverwendung passender Schlüsselableitungen. Nur verwenden, wenn eine Datei trotz korrektem Passwort nicht entschlüsselt werden kann; die Verarbeitung wird deutlich langsamer.")
        SetHeimdallToolTip(rbOutputSameFolder, "Im Quellordner speichern", "Speichert jede entschlüsselte Datei im Ordner der jeweiligen HCF-Quelldatei.")
        SetHeimdallToolTip(rbOutputCustomFolder, "Im Ausgabeordner speichern", "Speichert alle entschlüsselten Dateien in einem gemeinsamen, frei wählbaren Ausgabeordner.")
        SetHeimdallToolTip(txtOutputFolder, "Ausgabeordner", "Legt den Ordner fest, in dem die entschlüsselten Dateien gespeichert werden.")
        SetHeimdallToolTip(btnBrowseOutputFolder, "Ausgabeordner auswählen", "Öffnet die Ordnerauswahl für den gewünschten Ausgabeordner.")
        SetHeimdallToolTip(chkDeleteEncryptedSource, "Verschlüsselte Quelldateien löschen", "Löscht eine HCF-Quelldatei erst, nachdem ihre Entschlüsselung erfolgreich abgeschlossen wurde.")
        SetHeimdallToolTip(expDeleteOptions, "Erweiterte Löschoptionen", "Öffnet zusätzliche Einstellungen für das Überschreiben verschlüsselter Quelldateien vor dem Löschen.")
        SetHeimdallToolTip(chkSecureOverwrite, "Sicher überschreiben", "Überschreibt die verschlüsselte Quelldatei vor dem Löschen. Bei SSDs kann wegen Wear-Leveling und interner Speicherverwaltung keine vollständige physische Löschung garantiert werden.")
        SetHeimdallToolTip(cmbOverwritePasses, "Überschreibdurchgänge", "Legt fest, wie oft die verschlüsselte Quelldatei vor dem Löschen mit Zufallsdaten überschrieben wird. Mehr Durchgänge erhöhen den Zeitaufwand.")
        SetHeimdallToolTip(btnStartDecryption, "Entschlüsselung starten", "Startet die Entschlüsselung mit den aktuell gewählten Dateien und Einstellungen.")
    End Sub

    ''' <summary>
    ''' Uses the TooltipTitle and TooltipText styles when those resources are found; ShowOnDisabled
    ''' lets a tooltip still explain a disabled control such as the start button.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return
        Dim panel As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim textBlock As New TextBlock() With {.Text = text, .Margin = New Thickness(0, 6, 0, 0)}
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)
        panel.Children.Add(titleBlock)
        panel.Children.Add(textBlock)
        element.ToolTip = New ToolTip With {.Content = panel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Version comes from the entry assembly, falling back to the executing one; without a version
    ''' only the application name is shown.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return
        Dim assembly = Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim version = assembly.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(version)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty
        Dim terms As New List(Of Integer) From {version.Major, version.Minor}
        If version.Build > 0 OrElse version.Revision > 0 Then terms.Add(Math.Max(0, version.Build))
        If version.Revision > 0 Then terms.Add(version.Revision)
        Return String.Join(".", terms)
    End Function

    Private Shared Function FormatFileCount(count As Integer) As String
        If count = 1 Then Return "1 Datei"
        Return $"{count} Dateien"
    End Function

    ''' <summary>
    ''' Central refresh run after any input change: password field, output folder controls, delete
    ''' options, then the start zone.
    ''' </summary>
    Private Sub UpdateUiState()
        UpdatePasswordState()
        UpdateOutputModeState()
        UpdateSecureOverwriteState()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' An empty reason means ready: the zone gets the ready style and badge and the start button is
    ''' enabled; otherwise the reason text is shown and the button disabled.
    ''' </summary>
    Private Sub UpdateStartZoneState()
        If bdStartZone Is Nothing Then Return

        Dim missingReason As String = GetStartMissingReason()
        Dim isReady As Boolean = String.IsNullOrWhiteSpace(missingReason)

        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        If txtStartZoneStatus IsNot Nothing Then
            txtStartZoneStatus.Text = If(isReady, "Bereit für die Entschlüsselung", missingReason)
        End If
        If txtStartZoneBadge IsNot Nothing Then
            txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
            txtStartZoneBadge.Foreground = TryCast(FindResource(If(isReady, "BrushTextPrimary", "BrushTextSecondary")), Brush)
        End If
        If btnStartDecryption IsNot Nothing Then btnStartDecryption.IsEnabled = isReady
    End Sub

    ''' <summary>
    ''' Checks in a fixed order and returns the first gap: files, then login and stored password (or
    ''' a typed password), then the output folder. The stored password is fetched only to see that
    ''' it exists and goes to SecureZero in Finally; an exception while fetching is reported as
    ''' unavailable.
    ''' </summary>
    Private Function GetStartMissingReason() As String
        Dim itemCount As Integer = 0
        If CollectionSession IsNot Nothing Then itemCount = CollectionSession.ItemCount
        If itemCount <= 0 Then Return "Bitte zuerst HCF-Dateien hinzufügen."

        If rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            If Not Core.SessionManager.IsLoggedIn Then Return "Bitte zuerst ein Profil anmelden."

            Dim standardPassword As Byte() = Nothing
            Try
                standardPassword = Core.SessionManager.GetDefaultFilePasswordBytes()
                If standardPassword Is Nothing OrElse standardPassword.Length = 0 Then
                    Return "Im Profil ist kein Standard-Dateipasswort gespeichert."
                End If
            Catch
                Return "Das Profil-Standardpasswort ist derzeit nicht verfügbar."
            Finally
                HeimdallCrypto.SecureZero(standardPassword)
            End Try
        ElseIf txtPassword Is Nothing OrElse String.IsNullOrWhiteSpace(txtPassword.Password) Then
            Return "Bitte ein Passwort eingeben."
        End If

        If rbOutputCustomFolder IsNot Nothing AndAlso rbOutputCustomFolder.IsChecked.GetValueOrDefault(False) Then
            If txtOutputFolder Is Nothing OrElse String.IsNullOrWhiteSpace(txtOutputFolder.Text) Then
                Return "Bitte einen Ausgabeordner wählen."
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Delegates to the shared credential helper with this view's controls.
    ''' </summary>
    Private Sub UpdatePasswordState()
        Helpers.CredentialUiHelper.UpdatePasswordState(rbUseLoginKey, rbUseManualPassword, txtPassword, txtPasswordLabel)
    End Sub

    ''' <summary>
    ''' The folder label, field and browse button are shown and enabled only in custom-folder mode.
    ''' </summary>
    Private Sub UpdateOutputModeState()
        Dim customFolder As Boolean = rbOutputCustomFolder IsNot Nothing AndAlso rbOutputCustomFolder.IsChecked.GetValueOrDefault(False)
        If txtOutputFolderLabel IsNot Nothing Then txtOutputFolderLabel.Visibility = If(customFolder, Visibility.Visible, Visibility.Collapsed)
        If gridOutputFolder IsNot Nothing Then gridOutputFolder.Visibility = If(customFolder, Visibility.Visible, Visibility.Collapsed)
        If txtOutputFolder IsNot Nothing Then txtOutputFolder.IsEnabled = customFolder
        If btnBrowseOutputFolder IsNot Nothing Then btnBrowseOutputFolder.IsEnabled = customFolder
    End Sub

    ''' <summary>
    ''' Overwrite settings hang on deletion: without it the expander is hidden and closed and the
    ''' overwrite box dimmed and disabled; the pass count is enabled only when both deletion and
    ''' overwrite are checked.
    ''' </summary>
    Private Sub UpdateSecureOverwriteState()
        If chkDeleteEncryptedSource Is Nothing Then Return

        Dim isDeletionEnabled As Boolean = chkDeleteEncryptedSource.IsChecked.GetValueOrDefault(False)
        If expDeleteOptions IsNot Nothing Then
            expDeleteOptions.Visibility = If(isDeletionEnabled, Visibility.Visible, Visibility.Collapsed)
            If Not isDeletionEnabled Then expDeleteOptions.IsExpanded = False
        End If
        If chkSecureOverwrite IsNot Nothing Then
            chkSecureOverwrite.IsEnabled = isDeletionEnabled
            chkSecureOverwrite.Opacity = If(isDeletionEnabled, 1, 0.5)
        End If

        Dim isOverwriteEnabled As Boolean = isDeletionEnabled AndAlso chkSecureOverwrite IsNot Nothing AndAlso chkSecureOverwrite.IsChecked.GetValueOrDefault(False)
        If txtOverwritePassesLabel IsNot Nothing Then txtOverwritePassesLabel.Opacity = If(isOverwriteEnabled, 1, 0.5)
        If cmbOverwritePasses IsNot Nothing Then
            cmbOverwritePasses.IsEnabled = isOverwriteEnabled
            cmbOverwritePasses.Opacity = If(isOverwriteEnabled, 1, 0.5)
        End If
    End Sub

    ''' <summary>
    ''' Returns early when any summary text block is missing. The lines show entry count (singular
    ''' for one), total size, key source, cache mode and output target.
    ''' </summary>
    Private Sub UpdateSummary()
        If txtSummaryFiles Is Nothing OrElse txtSummaryKeyMode Is Nothing OrElse txtSummaryOutput Is Nothing Then Return

        Dim itemCount As Integer = 0
        Dim totalSize As Long = 0
        If CollectionSession IsNot Nothing Then
            itemCount = CollectionSession.ItemCount
            totalSize = CollectionSession.TotalSizeBytes
        End If

        Dim itemLabel As String = If(itemCount = 1, "1 Eintrag", $"{itemCount} Einträge")
        txtSummaryFiles.Text = $"Quellen: {itemLabel} | Gesamtgröße: {Helpers.FileSizeHelper.FormatSize(totalSize)}"

        Dim keyText As String = If(rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False),
                               "Schlüssel: Profil-Standardpasswort",
                               "Schlüssel: Manuell eingegebenes Passwort")
        Dim kdfText As String = If(chkDisableKdfCache IsNot Nothing AndAlso chkDisableKdfCache.IsChecked.GetValueOrDefault(False), "KDF: jedes Mal neu", "KDF: automatisch optimiert")
        txtSummaryKeyMode.Text = $"{keyText} | {kdfText}"

        Dim isCustomOutput As Boolean = rbOutputCustomFolder IsNot Nothing AndAlso rbOutputCustomFolder.IsChecked.GetValueOrDefault(False)
        Dim folderText As String = If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())
        If isCustomOutput Then
            If String.IsNullOrWhiteSpace(folderText) Then
                txtSummaryOutput.Text = "Ausgabe: Kein Ausgabeordner gewählt"
            Else
                txtSummaryOutput.Text = $"Ausgabe: {folderText}"
            End If
        Else
            txtSummaryOutput.Text = "Ausgabe: Entschlüsselte Dateien werden im Quellordner abgelegt"
        End If
    End Sub

    ''' <summary>
    ''' Keeps only file entries with a path and removes duplicate paths case-insensitively, keeping
    ''' the first occurrence in order; an absent session or item list gives an empty list.
    ''' </summary>
    Private Function GetSourceFilesFromCollection() As List(Of String)
        If CollectionSession Is Nothing OrElse CollectionSession.Items Is Nothing Then Return New List(Of String)()
        Return CollectionSession.Items.Where(Function(x) x IsNot Nothing AndAlso x.ItemType = Models.CollectionItemType.File AndAlso Not String.IsNullOrWhiteSpace(x.SourcePath)) _
            .Select(Function(x) x.SourcePath) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Returns a fresh array the caller owns and must wipe; the click handler does this in its
    ''' Finally. Profile mode needs a login and a non-empty stored password; an empty one is wiped
    ''' before throwing.
    ''' </summary>
    Private Function GetPasswordBytesForDecryption(useLoginKey As Boolean) As Byte()
        If useLoginKey Then
            If Not Core.SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Es ist kein Profil angemeldet.")
            End If

            Dim defaultPassword = Core.SessionManager.GetDefaultFilePasswordBytes()
            If defaultPassword Is Nothing OrElse defaultPassword.Length = 0 Then
                HeimdallCrypto.SecureZero(defaultPassword)
                Throw New InvalidOperationException("Im Profil ist kein Standard-Dateipasswort gespeichert.")
            End If

            Return defaultPassword
        End If

        Return GetManualPasswordBytesForDecryption()
    End Function

    ''' <summary>
    ''' UTF-8 bytes of the PasswordBox text; blank or whitespace-only input throws instead of
    ''' deriving from it.
    ''' </summary>
    Private Function GetManualPasswordBytesForDecryption() As Byte()
        Dim passwordText As String = If(txtPassword Is Nothing, String.Empty, txtPassword.Password)
        If String.IsNullOrWhiteSpace(passwordText) Then
            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If

        Return System.Text.Encoding.UTF8.GetBytes(passwordText)
    End Function

    ''' <summary>
    ''' Derives the key from the password and the salt, memory, iterations and parallelism stored in
    ''' the file header; only a 32-byte result is accepted, any other is wiped and rejected.
    ''' </summary>
    Private Function DerivePasswordKeyFromHeader(header As HeimdallCrypto.HeaderInfo, passwordBytes As Byte()) As Byte()
        If header Is Nothing Then Throw New InvalidOperationException("Header konnte nicht gelesen werden.")
        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Throw New InvalidOperationException("Diese Datei enthält keine Direkt-Passwort-KDF-Daten. Bitte den Profil-Key verwenden.")
        If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then Throw New InvalidOperationException("Bitte ein Passwort eingeben.")

        Dim key() As Byte = Core.KeyDerivationService.DeriveKey(passwordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
        If key Is Nothing OrElse key.Length <> 32 Then
            HeimdallCrypto.SecureZero(key)
            Throw New InvalidOperationException("Passwort-Key hat keine gültige Länge.")
        End If
        Return key
    End Function

    ''' <summary>
    ''' Returns a copy so the caller can wipe its working key without wiping the cached one; entries
    ''' without a 32-byte key give Nothing.
    ''' </summary>
    Private Shared Function CloneKey(entry As DecryptKdfCacheEntry) As Byte()
        If entry Is Nothing OrElse entry.Key Is Nothing OrElse entry.Key.Length <> 32 Then Return Nothing
        Return CType(entry.Key.Clone(), Byte())
    End Function

    ''' <summary>
    ''' Stores copies of key and salt because the caller wipes its working key in Finally. A
    ''' matching entry only gets its BatchId updated. An 11th entry wipes and removes the oldest
    ''' inserted one; refreshes do not reorder. A Nothing cache, used when caching is off, makes
    ''' this do nothing.
    ''' </summary>
    Private Shared Sub AddOrRefreshKdfCache(cache As List(Of DecryptKdfCacheEntry), header As HeimdallCrypto.HeaderInfo, key As Byte(), metadata As HeimdallCrypto.EntryMetadata)
        If cache Is Nothing OrElse header Is Nothing OrElse key Is Nothing OrElse key.Length <> 32 Then Return

        Dim batchId As String = Nothing
        If metadata IsNot Nothing Then batchId = metadata.BatchId

        Dim existing = cache.FirstOrDefault(Function(entry) entry.Matches(header))
        If existing IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(batchId) Then existing.BatchId = batchId
            Return
        End If

        cache.Add(New DecryptKdfCacheEntry With {
            .KdfName = header.KdfName,
            .MemoryKiB = header.KdfMemoryKiB,
            .Iterations = header.KdfIterations,
            .Parallelism = header.KdfParallelism,
            .Salt = If(header.KdfSalt Is Nothing, Array.Empty(Of Byte)(), CType(header.KdfSalt.Clone(), Byte())),
            .Key = CType(key.Clone(), Byte()),
            .BatchId = batchId
        })

        Do While cache.Count > MaxDecryptKdfCacheEntries
            Dim oldEntry = cache(0)
            HeimdallCrypto.SecureZero(oldEntry.Key)
            HeimdallCrypto.SecureZero(oldEntry.Salt)
            cache.RemoveAt(0)
        Loop
    End Sub

    ''' <summary>
    ''' Two Nothing arrays count as equal, one Nothing as different. Differences are ORed over every
    ''' byte instead of stopping at the first mismatch; the arrays are equal only if the total stays
    ''' 0.
    ''' </summary>
    Private Shared Function ByteArraysEqual(a As Byte(), b As Byte()) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return (a Is Nothing AndAlso b Is Nothing)
        If a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function

    ''' <summary>
    ''' Wipes key and salt of each entry before clearing the list; called from the worker's Finally
    ''' so cached keys do not outlive the run, even after an error.
    ''' </summary>
    Private Shared Sub ClearKdfCache(cache As List(Of DecryptKdfCacheEntry))
        If cache Is Nothing Then Return
        For Each entry In cache
            If entry Is Nothing Then Continue For
            HeimdallCrypto.SecureZero(entry.Key)
            HeimdallCrypto.SecureZero(entry.Salt)
        Next
        cache.Clear()
    End Sub

    ''' <summary>
    ''' Checks up front that the folder can be created and written: resolves the full path, creates
    ''' it if missing, then writes one byte to a randomly named probe (CreateNew fails rather than
    ''' reusing a file). Path and IO errors become user messages; the probe is deleted in Finally,
    ''' ignoring delete errors.
    ''' </summary>
    Private Shared Sub EnsureOutputFolderWritable(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Der Ausgabeordner ist ungültig.")
        End If

        Dim fullPath As String
        Try
            fullPath = Path.GetFullPath(folderPath)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
            Throw New InvalidOperationException($"Der Ausgabeordner ist ungültig:{Environment.NewLine}{folderPath}", ex)
        End Try

        Dim probePath As String = Path.Combine(fullPath, $".heimdall_write_test_{Guid.NewGuid():N}.tmp")
        Try
            If Not Directory.Exists(fullPath) Then Directory.CreateDirectory(fullPath)
            Using fs As New FileStream(probePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                fs.WriteByte(&H0)
                fs.Flush()
            End Using
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException($"Keine Schreibberechtigung für den Ausgabeordner:{Environment.NewLine}{fullPath}", ex)
        Catch ex As IOException
            Throw New InvalidOperationException($"Der Ausgabeordner kann nicht beschrieben werden:{Environment.NewLine}{fullPath}{Environment.NewLine}{ex.Message}", ex)
        Finally
            Try
                If File.Exists(probePath) Then File.Delete(probePath)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Custom mode puts every file in the trimmed folder; otherwise each output goes to its
    ''' source's directory, and a path without a directory part throws.
    ''' </summary>
    Private Function GetOutputDirectoryForSource(sourceFile As String, useCustomFolder As Boolean, outputFolderText As String) As String
        If useCustomFolder Then
            If String.IsNullOrWhiteSpace(outputFolderText) Then Throw New InvalidOperationException("Bitte einen Ausgabeordner wählen.")
            Return outputFolderText.Trim()
        Else
            Dim sourceDirectory = Path.GetDirectoryName(sourceFile)
            If String.IsNullOrWhiteSpace(sourceDirectory) Then Throw New InvalidOperationException("Quellordner der Datei konnte nicht bestimmt werden.")
            Return sourceDirectory
        End If
    End Function

    ''' <summary>
    ''' Reads at most the first 4096 bytes, looping over short reads. Example: a 1000-byte file gets
    ''' a 1000-byte buffer. The buffer shrinks if fewer bytes arrive than the length promised, and
    ''' goes to SecureZero after parsing. TryReadHeader may return Nothing, which the caller turns
    ''' into an error.
    ''' </summary>
    Private Function ReadHeaderFromEncryptedFile(sourceFile As String) As HeimdallCrypto.HeaderInfo
        Using fs As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.SequentialScan)
            If fs.Length <= 0 Then Throw New InvalidOperationException("Die verschlüsselte Datei ist leer.")
            Dim buffer(CInt(Math.Min(4096, fs.Length)) - 1) As Byte
            Dim total As Integer = 0
            Try
                Do While total < buffer.Length
                    Dim r = fs.Read(buffer, total, buffer.Length - total)
                    If r <= 0 Then Exit Do
                    total += r
                Loop
                If total <= 0 Then Throw New InvalidOperationException("Header konnte nicht gelesen werden.")
                If total <> buffer.Length Then ReDim Preserve buffer(total - 1)
                Return HeimdallCrypto.TryReadHeader(buffer)
            Finally
                HeimdallCrypto.SecureZero(buffer)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Decrypts into a uniquely named temp file in the target folder so a partial result never has
    ''' the final name and the later File.Move stays within one directory. Bytes after the envelope
    ''' count as an error; Flush(True) writes through to disk before success is returned. On any
    ''' failure the temp file is removed and the exception rethrown.
    ''' </summary>
    Private Function DecryptToTemporaryFile(sourceFile As String, outputDirectory As String, workingKey As Byte(), ByRef metadata As HeimdallCrypto.EntryMetadata) As String
        IO.Directory.CreateDirectory(outputDirectory)
        Dim tempOutputFile As String = Path.Combine(outputDirectory, $".heimdall_decrypt_{Guid.NewGuid():N}.tmp")
        Try
            Using sourceStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.SequentialScan)
                Using destinationStream As New FileStream(tempOutputFile, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1048576, FileOptions.SequentialScan)
                    metadata = Nothing
                    HeimdallCrypto.DecryptEnvelopeFromStream(sourceStream, destinationStream, workingKey, metadata)
                    If sourceStream.Position <> sourceStream.Length Then Throw New InvalidDataException("Unerwartete Zusatzdaten hinter der verschlüsselten Datei.")
                    destinationStream.Flush(True)
                End Using
            End Using
            Return tempOutputFile
        Catch
            Try
                If File.Exists(tempOutputFile) Then File.Delete(tempOutputFile)
            Catch
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Steps: check source and password, read the header, require direct-password mode, try each
    ''' cached key whose header matches, else derive from the password, then move the temp file to a
    ''' unique final name. kdfText reports reuse or new derivation. Finally removes any leftover
    ''' temp file and wipes the working key.
    ''' </summary>
    Private Function DecryptSingleFile(sourceFile As String, outputDirectory As String, passwordBytes As Byte(), kdfCache As List(Of DecryptKdfCacheEntry), ByRef kdfText As String) As String
        Dim workingKey() As Byte = Nothing
        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
        Dim tempOutputFile As String = Nothing
        Try
            If Not File.Exists(sourceFile) Then Throw New FileNotFoundException("Quelldatei nicht gefunden.", sourceFile)
            If New FileInfo(sourceFile).Length <= 0 Then Throw New InvalidOperationException("Die verschlüsselte Datei ist leer.")
            If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then Throw New InvalidOperationException("Bitte ein Passwort eingeben.")

            Dim sourceHeader As HeimdallCrypto.HeaderInfo = ReadHeaderFromEncryptedFile(sourceFile)
            If sourceHeader Is Nothing Then Throw New InvalidOperationException("Header konnte nicht gelesen werden.")
            If sourceHeader.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Throw New InvalidOperationException("Diese Datei enthält keine Direkt-Passwort-KDF-Daten. Bitte den Profil-Key verwenden.")

            Dim reusedKdf As Boolean = False
            If kdfCache IsNot Nothing AndAlso kdfCache.Count > 0 Then
                ' ToList snapshots the matching entries first. A failed attempt with a cached key,
                ' for any reason, deletes its temp file and moves on to the next candidate instead
                ' of failing the file.
                For Each cacheEntry In kdfCache.Where(Function(entry) entry IsNot Nothing AndAlso entry.Matches(sourceHeader)).ToList()
                    HeimdallCrypto.SecureZero(workingKey)
                    workingKey = CloneKey(cacheEntry)
                    If workingKey IsNot Nothing Then
                        Try
                            metadata = Nothing
                            tempOutputFile = DecryptToTemporaryFile(sourceFile, outputDirectory, workingKey, metadata)
                            reusedKdf = True
                            kdfText = "Lesen: " & Helpers.OperationLogHelper.KdfReused()
                            If metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(metadata.BatchId) Then cacheEntry.BatchId = metadata.BatchId
                            Exit For
                        Catch ex As Exception
                            If Not String.IsNullOrWhiteSpace(tempOutputFile) Then
                                Try
                                    If File.Exists(tempOutputFile) Then File.Delete(tempOutputFile)
                                Catch
                                End Try
                            End If
                            tempOutputFile = Nothing
                            metadata = Nothing
                        End Try
                    End If
                Next
            End If

            ' Fresh derivation; if decryption with this key fails, the exception leaves the method
            ' and the file counts as an error. On success the key is added to the cache for later
            ' files.
            If Not reusedKdf Then
                HeimdallCrypto.SecureZero(workingKey)
                workingKey = DerivePasswordKeyFromHeader(sourceHeader, passwordBytes)
                kdfText = "Lesen: " & Helpers.OperationLogHelper.KdfNew()
                metadata = Nothing
                tempOutputFile = DecryptToTemporaryFile(sourceFile, outputDirectory, workingKey, metadata)
                AddOrRefreshKdfCache(kdfCache, sourceHeader, workingKey, metadata)
            End If

            ' Name from the decrypted metadata, else the source name minus its last extension,
            ' e.g. "a.txt.hcf" gives "a.txt".
            Dim fileName As String = If(metadata Is Nothing, Nothing, metadata.FileName)
            If String.IsNullOrWhiteSpace(fileName) Then fileName = Path.GetFileNameWithoutExtension(sourceFile)
            fileName = MakeSafeLeafFileName(fileName)

            IO.Directory.CreateDirectory(outputDirectory)
            Dim targetPath As String = Path.Combine(outputDirectory, fileName)
            targetPath = EnsureUniqueFilePath(targetPath)
            ' Clearing tempOutputFile after the move keeps Finally from deleting the file that now
            ' has its final name.
            File.Move(tempOutputFile, targetPath)
            tempOutputFile = Nothing
            Return targetPath
        Finally
            If Not String.IsNullOrWhiteSpace(tempOutputFile) Then
                Try
                    If File.Exists(tempOutputFile) Then File.Delete(tempOutputFile)
                Catch
                End Try
            End If
            HeimdallCrypto.SecureZero(workingKey)
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the last path segment, so a name stored in the file cannot place output outside
    ''' the target folder, then replaces invalid characters with "_". Example: "..\docs\a?b.txt"
    ''' gives "a_b.txt". Empty results fall back to "entschluesselt.bin".
    ''' </summary>
    Private Function MakeSafeLeafFileName(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then Return "entschluesselt.bin"
        Dim result As String = Path.GetFileName(fileName)
        For Each invalidChar In Path.GetInvalidFileNameChars()
            result = result.Replace(invalidChar, "_"c)
        Next
        If String.IsNullOrWhiteSpace(result) Then result = "entschluesselt.bin"
        Return result
    End Function

    ''' <summary>
    ''' Appends _1, _2, … before the extension until the name is free at check time. Example: if
    ''' "report.pdf" exists it tries "report_1.pdf", then "report_2.pdf".
    ''' </summary>
    Private Function EnsureUniqueFilePath(targetPath As String) As String
        If Not File.Exists(targetPath) Then Return targetPath
        Dim directoryName As String = Path.GetDirectoryName(targetPath)
        Dim baseName As String = Path.GetFileNameWithoutExtension(targetPath)
        Dim extension As String = Path.GetExtension(targetPath)
        Dim index As Integer = 1
        Do
            Dim candidate As String = Path.Combine(directoryName, $"{baseName}_{index}{extension}")
            If Not File.Exists(candidate) Then Return candidate
            index += 1
        Loop
    End Function

    ''' <summary>
    ''' Reads the ComboBoxItem content, or the item text for other item types; with nothing selected
    ''' one pass is used.
    ''' </summary>
    Private Function GetOverwritePassCount() As Integer
        If cmbOverwritePasses Is Nothing OrElse cmbOverwritePasses.SelectedItem Is Nothing Then Return 1
        Dim selectedItem = TryCast(cmbOverwritePasses.SelectedItem, ComboBoxItem)
        If selectedItem IsNot Nothing Then Return ParseOverwritePassCount(Convert.ToString(selectedItem.Content))
        Return ParseOverwritePassCount(cmbOverwritePasses.SelectedItem.ToString())
    End Function

    ''' <summary>
    ''' Keeps only digit characters and parses them; no digits or a zero gives 1. Example: "3
    ''' Durchgänge" gives 3.
    ''' </summary>
    Private Function ParseOverwritePassCount(value As String) As Integer
        If String.IsNullOrWhiteSpace(value) Then Return 1
        Dim digits As String = New String(value.Where(Function(c) Char.IsDigit(c)).ToArray())
        Dim pass As Integer
        If Integer.TryParse(digits, pass) AndAlso pass > 0 Then Return pass
        Return 1
    End Function

    ''' <summary>
    ''' Plain mode deletes only if the file still exists; secure mode overwrites first and then
    ''' deletes.
    ''' </summary>
    Private Sub DeleteSourceFile(filePath As String, secureOverwrite As Boolean, overwritePasses As Integer)
        If secureOverwrite Then
            SecureOverwriteFile(filePath, overwritePasses)
        Else
            If File.Exists(filePath) Then File.Delete(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Each pass rewinds to 0, writes fresh random bytes over the whole length in 8 KiB chunks and
    ''' flushes to disk. Example: 20,000 bytes are written as 8192, 8192 and 3616. After the passes
    ''' the file is truncated to zero, the stream closed and the file deleted. Passes ≤ 0 become 1;
    ''' a missing file is skipped.
    ''' </summary>
    Private Sub SecureOverwriteFile(filePath As String, passes As Integer)
        If Not File.Exists(filePath) Then Return
        If passes <= 0 Then passes = 1
        Dim fileLength As Long = New FileInfo(filePath).Length
        Dim buffer(8191) As Byte
        Try
            Using rng = RandomNumberGenerator.Create()
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Write, FileShare.None)
                    For pass As Integer = 1 To passes
                        fs.Position = 0
                        Dim remaining As Long = fileLength
                        Do While remaining > 0
                            Dim chunk As Integer = CInt(Math.Min(CLng(buffer.Length), remaining))
                            rng.GetBytes(buffer)
                            fs.Write(buffer, 0, chunk)
                            remaining -= chunk
                        Loop
                        fs.Flush(True)
                    Next
                    fs.SetLength(0)
                End Using
            End Using
        Finally
            HeimdallCrypto.SecureZero(buffer)
        End Try
        File.Delete(filePath)
    End Sub

    ''' <summary>
    ''' Flow: block re-entry, take an operation lease, validate and read all settings on the UI
    ''' thread, run the per-file loop in Task.Run, then report the outcome. Per-file errors are
    ''' caught inside the loop so one bad file does not stop the rest; the outer Catch handles
    ''' failures before or around it.
    ''' </summary>
    Private Async Sub btnStartDecryption_Click(sender As Object, e As RoutedEventArgs)
        If _operationRunning Then Return
        _operationRunning = True
        Dim operationLease As IDisposable = Nothing

        Dim passwordBytes As Byte() = Nothing

        Try
            ' The lease is held for the whole run and disposed last, in the innermost Finally.
            operationLease = Services.HeimdallOperationService.BeginCriticalOperation(Services.HeimdallOperationKind.Decryption)

            txtStatus.Text = "Prüfe Eingaben ..."
            btnStartDecryption.IsEnabled = False
            BeginOperationLog()

            Dim sourceFiles As List(Of String) = GetSourceFilesFromCollection()
            If sourceFiles Is Nothing OrElse sourceFiles.Count = 0 Then Throw New InvalidOperationException("Es sind keine Dateien zur Entschlüsselung vorhanden.")

            ' Every setting is read into locals here on the UI thread because the worker below
            ' must not read WPF controls.
            Dim useLoginKey As Boolean = If(rbUseLoginKey Is Nothing, False, rbUseLoginKey.IsChecked.GetValueOrDefault(False))
            passwordBytes = GetPasswordBytesForDecryption(useLoginKey)

            Dim useCustomFolder As Boolean = If(rbOutputCustomFolder Is Nothing, False, rbOutputCustomFolder.IsChecked.GetValueOrDefault(False))
            Dim outputFolderText As String = If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text.Trim())
            If useCustomFolder AndAlso String.IsNullOrWhiteSpace(outputFolderText) Then
                Throw New InvalidOperationException("Bitte einen Ausgabeordner wählen.")
            End If
            ' Writability is checked once before any file is touched, so a bad folder fails the
            ' run up front instead of failing every file.
            If useCustomFolder Then EnsureOutputFolderWritable(outputFolderText)

            Dim deleteInputs As Boolean = If(chkDeleteEncryptedSource Is Nothing, False, chkDeleteEncryptedSource.IsChecked.GetValueOrDefault(False))
            Dim secureDelete As Boolean = If(chkSecureOverwrite Is Nothing, False, chkSecureOverwrite.IsChecked.GetValueOrDefault(False))
            Dim overwritePassCount As Integer = GetOverwritePassCount()
            Dim disableKdfCache As Boolean = If(chkDisableKdfCache Is Nothing, False, chkDisableKdfCache.IsChecked.GetValueOrDefault(False))

            Dim totalCount As Integer = sourceFiles.Count
            Dim successCount As Integer = 0
            Dim errorCount As Integer = 0

            txtStatus.Text = $"Starte Entschlüsselung von {FormatFileCount(totalCount)} ..."
            AddLogLines(New List(Of String) From {
                $"Entschlüsselung gestartet. Dateien: {totalCount}",
                $"Schlüsselmodus: {If(useLoginKey, "Profil-Standardpasswort", "Manuelles Passwort")}",
                If(disableKdfCache, "KDF-Schlüssel: Schlüssel wird für jede Datei neu berechnet", "KDF-Schlüssel: automatisch optimiert, nur bei passendem Header"),
                String.Empty
            })
            ' With one file the detail text names it; otherwise it shows an "x of n" counter, here
            ' starting at 0.
            ShowProgressDisplay("Entschlüsselung läuft ...", If(totalCount <= 1, "1 Datei wird verarbeitet ...", $"0 von {totalCount} Dateien verarbeitet"), totalCount)
            ' Only the worker writes successCount and errorCount, and they are read after Await
            ' returns. UI changes go through Dispatcher.Invoke, which waits for the UI thread to
            ' run them, so log entries keep file order.
            Await Task.Run(Sub()
                               Dim currentIndex As Integer = 0
                               ' Nothing turns caching off: DecryptSingleFile skips lookups and
                               ' AddOrRefreshKdfCache ignores the add.
                               Dim kdfCache As List(Of DecryptKdfCacheEntry) = If(disableKdfCache, Nothing, New List(Of DecryptKdfCacheEntry)())
                               Try
                                   For Each sourceFile In sourceFiles
                                       currentIndex += 1
                                       ' Starts as the source path and becomes the output path
                                       ' once decryption succeeds, so the log names whichever file
                                       ' exists.
                                       Dim fileLabel As String = If(sourceFile, $"Datei {currentIndex}")
                                       Dim sizeText As String = "-"
                                       Dim kdfText As String = BuildReadKdfLogText(useLoginKey)
                                       Try
                                           If String.IsNullOrWhiteSpace(sourceFile) Then Throw New InvalidOperationException("Ungültiger Dateieintrag.")
                                           If Not File.Exists(sourceFile) Then Throw New FileNotFoundException("Quelldatei nicht gefunden.", sourceFile)
                                           ' Size of the encrypted source; failures before this
                                           ' line leave "-".
                                           sizeText = FormatByteSize(New FileInfo(sourceFile).Length)
                                           Dim outputDirectory = GetOutputDirectoryForSource(sourceFile, useCustomFolder, outputFolderText)
                                           Dim outputPath As String = DecryptSingleFile(sourceFile, outputDirectory, passwordBytes, kdfCache, kdfText)
                                           fileLabel = outputPath
                                           ' Sources are deleted only after DecryptSingleFile has
                                           ' returned a path. A deletion failure lands in the
                                           ' Catch and counts as an error although the decrypted
                                           ' file already exists; fileLabel then holds the output
                                           ' path.
                                           If deleteInputs Then DeleteSourceFile(sourceFile, secureDelete, overwritePassCount)
                                           successCount += 1
                                           Dispatcher.Invoke(Sub()
                                                                 txtStatus.Text = $"[{currentIndex}/{totalCount}] Entschlüsselt: {Path.GetFileName(sourceFile)}"
                                                                 UpdateProgressDisplay("Entschlüsselung läuft ...", If(totalCount <= 1, $"Datei wird verarbeitet: {Path.GetFileName(sourceFile)}", $"{currentIndex} von {totalCount} Dateien verarbeitet"), currentIndex, totalCount)
                                                                 AddLogLines(BuildDecryptEntryLogLines(currentIndex, totalCount, fileLabel, sizeText, kdfText, "OK", currentIndex > 1))
                                                             End Sub)
                                       Catch ex As Exception
                                           errorCount += 1

                                           ' Locals handed to RegisterOperationError inside the
                                           ' Invoke lambda.
                                           Dim capturedSource As String = sourceFile
                                           Dim capturedOutput As String = fileLabel
                                           Dim capturedMessage As String = ex.Message
                                           Dispatcher.Invoke(Sub()
                                                                 txtStatus.Text = $"[{currentIndex}/{totalCount}] Fehler bei: {Path.GetFileName(sourceFile)}"
                                                                 UpdateProgressDisplay("Entschlüsselung läuft ...", If(totalCount <= 1, $"Fehler bei Datei: {Path.GetFileName(sourceFile)}", $"{currentIndex} von {totalCount} Dateien verarbeitet"), currentIndex, totalCount)
                                                                 RegisterOperationError(currentIndex, totalCount, capturedSource, capturedOutput, capturedMessage)
                                                                 AddLogLines(BuildDecryptEntryLogLines(currentIndex, totalCount, fileLabel, sizeText, kdfText, Helpers.OperationLogHelper.StatusError(ex.Message), currentIndex > 1))
                                                             End Sub)
                                       End Try
                                   Next
                               Finally
                                   ' Runs even if the loop throws, so cached keys are wiped on
                                   ' every path.
                                   ClearKdfCache(kdfCache)
                               End Try
                           End Sub)

            ' Three outcomes: no errors, no successes, or a mixed result shown with warning
            ' colours. Both counts cannot be zero because the file list was checked non-empty.
            If errorCount = 0 Then
                txtStatus.Text = $"Entschlüsselung abgeschlossen. {FormatFileCount(successCount)} erfolgreich entschlüsselt."
                CompleteProgressDisplay("Entschlüsselung abgeschlossen", $"{FormatFileCount(successCount)} erfolgreich verarbeitet", True)
            ElseIf successCount = 0 Then
                txtStatus.Text = $"Entschlüsselung fehlgeschlagen. {FormatFileCount(errorCount)} konnten nicht verarbeitet werden."
                CompleteProgressDisplay("Entschlüsselung fehlgeschlagen", $"Keine Datei konnte verarbeitet werden. Fehler: {errorCount}", False)
            Else
                txtStatus.Text = $"Entschlüsselung teilweise abgeschlossen. Erfolgreich: {successCount}, Fehler: {errorCount}"
                CompletePartialProgressDisplay("Entschlüsselung teilweise abgeschlossen", $"Erfolgreich: {successCount} | Fehler: {errorCount}")
            End If

        Catch ex As Exception
            ' Reached for failures outside the per-file handling, for example no files, no
            ' password or an unwritable output folder.
            txtStatus.Text = ex.Message
            CompleteProgressDisplay("Verarbeitung abgebrochen", ex.Message, False)
            AddLogLines(New List(Of String) From {$"FEHLER: {ex.Message}"})
        Finally
            ' The nested Finally resets the running flag and releases the lease even if the UI
            ' refresh throws; the password array is wiped on every path.
            Try
                HeimdallCrypto.SecureZero(passwordBytes)
                btnStartDecryption.IsEnabled = True
                UpdateUiState()
                UpdateSummary()
            Finally
                _operationRunning = False
                If operationLease IsNot Nothing Then operationLease.Dispose()
            End Try
        End Try
    End Sub

End Class
