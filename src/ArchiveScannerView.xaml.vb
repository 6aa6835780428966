' Provides the code-behind for a WPF view that reads an encrypted archive file, lists its entries
' in a grid, checks each entry with a password-derived key, and extracts entries to an output
' folder. The four start buttons share one pattern: they set the busy flag, collect paths and a
' key context on the UI thread, run a worker on the thread pool, and receive log lines, errors and
' progress back through a Progress(Of WorkProgressInfo) that lands in ApplyProgress. Each worker
' rescans the archive to get entry offsets, then resolves a key per entry through a small
' in-memory cache of derived keys. Password bytes, derived keys and cached keys are handed to
' HeimdallCrypto.SecureZero in Finally blocks once they are no longer needed. A live log capped at
' MaxLogLines and a separate structured error list feed one list box, which switches between the
' two views.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Threading.Tasks
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Services

Partial Public Class ArchiveScannerView

    ''' <summary>
    ''' Guards against re-entry: every start button and most input handlers return early while this
    ''' is True, and SetBusy uses it to lock the inputs. The click handlers set it directly before
    ''' their first slow step, so a second click during preparation is ignored too.
    ''' </summary>
    Private _isBusy As Boolean = False
    Private _lastHelpButton As Button
    ''' <summary>
    ''' Remembers which help button opened the slider so focus can go back to it when the slider
    ''' closes; a sender that is not a Button leaves the field Nothing.
    ''' </summary>
    Private Sub OpenContextHelp(ByVal sender As Object, ByVal relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        ArchiveHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub ArchiveContentHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Archive/ArchivinhaltUndPruefung.json")
    End Sub

    Private Sub KeyPasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Archive/SchluesselUndPasswort.json")
    End Sub

    Private Sub KeyDerivationHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Archive/Schluesselableitung.json")
    End Sub

    Private Sub ExtractModeHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Archive/Entpackmodus.json")
    End Sub

    Private Sub ArchiveOutputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Archive/ArchivUndAusgabe.json")
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the help button that opened the slider, so the user continues
    ''' where they left off. Nothing happens if the help was opened from a non-button sender.
    ''' </summary>
    Private Sub ArchiveHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Wraps the status text block and progress bar; every progress state change below goes through
    ''' this helper, so it must exist before any SetStatus or progress call.
    ''' </summary>
    Private _progressDisplay As ProgressDisplayHelper
    ''' <summary>
    ''' True while the archive content row is shrunk to ArchiveContentCollapsedHeight and the log
    ''' row takes the rest of the left grid.
    ''' </summary>
    Private _isArchiveContentCollapsed As Boolean = False
    ''' <summary>
    ''' Timer and start/target heights of the running collapse animation; all of these are replaced
    ''' on each toggle and the timer is Nothing when no animation runs.
    ''' </summary>
    Private _archiveContentAnimationTimer As DispatcherTimer
    Private _archiveContentAnimationStart As DateTime
    Private _archiveContentStartHeight As Double
    Private _archiveContentTargetHeight As Double
    Private _logStartHeight As Double
    Private _logTargetHeight As Double
    ''' <summary>
    ''' Pixel height of the collapsed archive content row, also used as the minimum height either
    ''' row may be animated to.
    ''' </summary>
    Private Const ArchiveContentCollapsedHeight As Double = 80.0
    ''' <summary>
    ''' Total duration of the collapse or expand animation; ticks past this point clamp progress to
    ''' 1 and end it.
    ''' </summary>
    Private Const ArchiveContentAnimationMilliseconds As Double = 220.0
    ''' <summary>
    ''' Upper bound on derived keys kept per operation; adding an eleventh entry evicts the oldest
    ''' one.
    ''' </summary>
    Private Const MaxArchiveKdfCacheEntries As Integer = 10
    ''' <summary>
    ''' Cap for both the backing list of log lines and the items in the log list box; older lines
    ''' are dropped from the front.
    ''' </summary>
    Private Const MaxLogLines As Integer = 500
    ''' <summary>
    ''' Every log line of the current session up to MaxLogLines, kept independently of the list box
    ''' so the full log can be rebuilt after the error-only view.
    ''' </summary>
    Private ReadOnly _liveLogLines As New List(Of String)
    ''' <summary>
    ''' Structured errors of the current operation; cleared when an operation starts and shown by
    ''' RenderErrorLog.
    ''' </summary>
    Private ReadOnly _operationErrors As New List(Of OperationErrorInfo)
    ''' <summary>
    ''' Selects which view the log list box shows; while True, new live lines are stored but not
    ''' added to the list box.
    ''' </summary>
    Private _showErrorsOnly As Boolean = False

    ''' <summary>
    ''' InitializeComponent must run first because every following call touches named controls; the
    ''' remaining calls bring the password mode, toggle button, start zone and log filter buttons
    ''' into a state matching the initial control values.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        _progressDisplay = New ProgressDisplayHelper(txtBusyStatus, progressWork)
        CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginPassword, rbUseManualPassword)
        ApplyStaticToolTips()
        UpdateFooterVersion()
        UpdatePasswordModeState()
        UpdateArchiveContentToggleButton()
        UpdateArchiveStartZoneState()
        UpdateLogFilterButtons()
    End Sub


    ''' <summary>
    ''' Stops a running collapse animation so its timer does not keep resizing rows of a view that
    ''' is no longer loaded.
    ''' </summary>
    Private Sub ArchiveScannerView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        StopArchiveContentAnimation()
    End Sub

    Private Sub BtnToggleArchiveContent_Click(sender As Object, e As RoutedEventArgs)
        ToggleArchiveContentCollapsed()
    End Sub

    ''' <summary>
    ''' Switches the archive content row between collapsed and expanded, either instantly when the
    ''' grid is too small or by animating both rows in pixel units and handing back to star sizing
    ''' at the end. Returns without change when any of the required grid parts is missing.
    ''' </summary>
    Private Sub ToggleArchiveContentCollapsed()
        If grdLeftSide Is Nothing OrElse rowArchiveContent Is Nothing OrElse rowLog Is Nothing Then
            Return
        End If

        Dim collapseNow As Boolean = Not _isArchiveContentCollapsed
        Dim currentHeight As Double = grdLeftSide.ActualHeight
        Dim spacerHeight As Double = If(rowArchiveContentSpacer Is Nothing, 12.0, Math.Max(0.0, rowArchiveContentSpacer.ActualHeight))

        ' Below the height of two collapsed rows plus the spacer there is no room to animate; with
        ' the default 12-pixel spacer that limit is 80 + 12 + 80 = 172 pixels.
        If currentHeight <= ArchiveContentCollapsedHeight + spacerHeight + ArchiveContentCollapsedHeight Then
            _isArchiveContentCollapsed = collapseNow
            ApplyArchiveContentLayoutInstant()
            UpdateArchiveContentToggleButton()
            Return
        End If

        ' A toggle during a running animation stops the old timer, so the new animation starts
        ' from the heights the rows currently have.
        StopArchiveContentAnimation()

        _archiveContentStartHeight = Math.Max(0.0, rowArchiveContent.ActualHeight)
        _logStartHeight = Math.Max(0.0, rowLog.ActualHeight)

        If collapseNow Then
            _archiveContentTargetHeight = ArchiveContentCollapsedHeight
            ' Collapsing gives the content row its fixed height and the log row the rest, never
            ' below 80; for a 600-pixel grid with a 12-pixel spacer the log row targets 600 - 12 -
            ' 80 = 508 pixels.
            _logTargetHeight = Math.Max(ArchiveContentCollapsedHeight, currentHeight - spacerHeight - _archiveContentTargetHeight)
        Else
            Dim freeHeight As Double = Math.Max(0.0, currentHeight - spacerHeight)
            ' Expanding splits the free height 3.2 to 1.2 like the star layout applied at the end;
            ' for 588 free pixels the content row targets 588 * 3.2 / 4.4 ≈ 427.6 and the log row
            ' about 160.4.
            _archiveContentTargetHeight = Math.Max(ArchiveContentCollapsedHeight, freeHeight * 3.2 / 4.4)
            _logTargetHeight = Math.Max(ArchiveContentCollapsedHeight, freeHeight - _archiveContentTargetHeight)
        End If

        ' Star-sized rows cannot be interpolated, so both rows are pinned to their current pixel
        ' height before the timer starts changing them.
        rowArchiveContent.Height = New GridLength(_archiveContentStartHeight, GridUnitType.Pixel)
        rowLog.Height = New GridLength(_logStartHeight, GridUnitType.Pixel)

        ' The state and button glyph flip right away rather than after the animation, so a second
        ' click reverses the new state.
        _isArchiveContentCollapsed = collapseNow
        UpdateArchiveContentToggleButton()

        ' A 16 ms interval gives roughly 60 ticks per second; the timer only triggers redraws, the
        ' height itself is computed from the elapsed wall-clock time.
        _archiveContentAnimationStart = DateTime.Now
        _archiveContentAnimationTimer = New DispatcherTimer() With {
            .Interval = TimeSpan.FromMilliseconds(16)
        }
        AddHandler _archiveContentAnimationTimer.Tick, AddressOf ArchiveContentAnimation_Tick
        _archiveContentAnimationTimer.Start()
    End Sub

    ''' <summary>
    ''' Computes the row heights for the current point in time, so a late or skipped tick does not
    ''' slow the animation down.
    ''' </summary>
    Private Sub ArchiveContentAnimation_Tick(sender As Object, e As EventArgs)
        Dim elapsedMilliseconds As Double = (DateTime.Now - _archiveContentAnimationStart).TotalMilliseconds
        Dim progress As Double = Math.Min(1.0, Math.Max(0.0, elapsedMilliseconds / ArchiveContentAnimationMilliseconds))
        ' Cubic ease-out: fast at first and slowing toward the end; at 110 of 220 ms progress is
        ' 0.5 and eased is 1 - 0.5³ = 0.875, so the rows have covered 87.5 % of the way.
        Dim eased As Double = 1.0 - Math.Pow(1.0 - progress, 3.0)

        Dim archiveHeight As Double = _archiveContentStartHeight + ((_archiveContentTargetHeight - _archiveContentStartHeight) * eased)
        Dim logHeight As Double = _logStartHeight + ((_logTargetHeight - _logStartHeight) * eased)
        rowArchiveContent.Height = New GridLength(Math.Max(0.0, archiveHeight), GridUnitType.Pixel)
        rowLog.Height = New GridLength(Math.Max(0.0, logHeight), GridUnitType.Pixel)

        ' On the last tick the pixel heights are replaced by the star or fixed layout, so later
        ' window resizes redistribute the space again.
        If progress >= 1.0 Then
            StopArchiveContentAnimation()
            ApplyArchiveContentLayoutInstant()
        End If
    End Sub

    ''' <summary>
    ''' Sets the final layout for the current state: collapsed uses a fixed 80-pixel content row and
    ''' a star log row, expanded uses the 3.2 : 1.2 star split, and the spacer is reset to 12 pixels
    ''' in both cases.
    ''' </summary>
    Private Sub ApplyArchiveContentLayoutInstant()
        If rowArchiveContent Is Nothing OrElse rowLog Is Nothing Then
            Return
        End If

        If _isArchiveContentCollapsed Then
            rowArchiveContent.Height = New GridLength(ArchiveContentCollapsedHeight, GridUnitType.Pixel)
            rowLog.Height = New GridLength(1.0, GridUnitType.Star)
        Else
            rowArchiveContent.Height = New GridLength(3.2, GridUnitType.Star)
            rowLog.Height = New GridLength(1.2, GridUnitType.Star)
        End If

        If rowArchiveContentSpacer IsNot Nothing Then
            rowArchiveContentSpacer.Height = New GridLength(12)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handler before stopping so a tick already queued cannot touch the rows of a
    ''' finished animation; the timer field is set to Nothing to mark that no animation runs.
    ''' </summary>
    Private Sub StopArchiveContentAnimation()
        If _archiveContentAnimationTimer IsNot Nothing Then
            RemoveHandler _archiveContentAnimationTimer.Tick, AddressOf ArchiveContentAnimation_Tick
            _archiveContentAnimationTimer.Stop()
            _archiveContentAnimationTimer = Nothing
        End If
    End Sub

    Private Sub UpdateArchiveContentToggleButton()
        If btnToggleArchiveContent Is Nothing Then Return

        If _isArchiveContentCollapsed Then
            btnToggleArchiveContent.Content = "▼"
            SetHeimdallToolTip(btnToggleArchiveContent, "Archivinhalt anzeigen", "Blendet die Liste der erkannten Archiveinträge wieder ein.")
        Else
            btnToggleArchiveContent.Content = "▲"
            SetHeimdallToolTip(btnToggleArchiveContent, "Archivinhalt einklappen", "Klappt die Liste der Archiveinträge ein und vergrößert den Protokollbereich.")
        End If
    End Sub
    Private Sub KeySource_Checked(sender As Object, e As RoutedEventArgs)
        UpdatePasswordModeState()
        UpdateArchiveStartZoneState()
    End Sub

    Private Sub PasswordInputChanged(sender As Object, e As RoutedEventArgs)
        UpdateArchiveStartZoneState()
    End Sub

    ''' <summary>
    ''' Lets CredentialUiHelper set the password controls for the chosen mode, then clears any typed
    ''' password when the profile password is selected so it is not used by mistake later.
    ''' </summary>
    Private Sub UpdatePasswordModeState()
        CredentialUiHelper.UpdatePasswordState(rbUseLoginPassword, rbUseManualPassword, txtPassword, txtPasswordLabel)

        If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked = True AndAlso txtPassword IsNot Nothing Then
            txtPassword.Clear()
        End If

        ' Runs after the helper has set the control states, so during an operation the mode
        ' buttons and password box stay locked even if the helper enabled them.
        If _isBusy Then
            If rbUseManualPassword IsNot Nothing Then rbUseManualPassword.IsEnabled = False
            If rbUseLoginPassword IsNot Nothing Then rbUseLoginPassword.IsEnabled = False
            If txtPassword IsNot Nothing Then txtPassword.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Text changes are ignored while busy because SetBusy(False) refreshes the start zone once the
    ''' operation ends.
    ''' </summary>
    Private Sub StartInputChanged(sender As Object, e As TextChangedEventArgs)
        If _isBusy Then Return
        UpdateArchiveStartZoneState()
    End Sub

    Private Sub DgEntries_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isBusy Then Return
        UpdateArchiveStartZoneState()
    End Sub

    ''' <summary>
    ''' Recomputes readiness from the current inputs and applies it to the start zone style, status
    ''' text, badge and the four action buttons. Scanning needs only an existing archive, validation
    ''' also needs a usable password, and extraction needs archive, output folder and password.
    ''' </summary>
    Private Sub UpdateArchiveStartZoneState()
        If bdStartZone Is Nothing Then Return

        Dim missingReason As String = GetArchiveStartMissingReason()
        Dim isReady As Boolean = String.IsNullOrWhiteSpace(missingReason)
        Dim canScan As Boolean = CanScanArchive()
        Dim canValidate As Boolean = CanValidateArchive()

        ' FindResource throws when a key is missing, so both start zone styles and both badge
        ' brushes must exist in the resources reachable from this view.
        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)

        If txtBusyStatus IsNot Nothing Then
            txtBusyStatus.Text = If(isReady, "Bereit zum Entpacken", missingReason)
        End If

        If txtStartZoneBadge IsNot Nothing Then
            txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
            txtStartZoneBadge.Foreground = TryCast(FindResource(If(isReady, "BrushTextPrimary", "BrushTextSecondary")), Brush)
        End If

        ' Each button is disabled while busy regardless of readiness; extracting the selection
        ' also needs at least one selected grid row.
        If btnScan IsNot Nothing Then btnScan.IsEnabled = canScan AndAlso Not _isBusy
        If btnValidateArchive IsNot Nothing Then btnValidateArchive.IsEnabled = canValidate AndAlso Not _isBusy
        If btnExtractAll IsNot Nothing Then btnExtractAll.IsEnabled = isReady AndAlso Not _isBusy
        If btnExtractSelected IsNot Nothing Then
            Dim hasSelection As Boolean = dgEntries IsNot Nothing AndAlso dgEntries.SelectedItems IsNot Nothing AndAlso dgEntries.SelectedItems.Count > 0
            btnExtractSelected.IsEnabled = isReady AndAlso hasSelection AndAlso Not _isBusy
        End If
    End Sub


    ''' <summary>
    ''' Returns an empty string when the profile holds a non-empty default file password, otherwise
    ''' a user-facing reason; any exception from the session is turned into one generic message.
    ''' </summary>
    Private Function GetProfileStandardPasswordMissingReason() As String
        If Not SessionManager.IsLoggedIn Then
            Return "Bitte zuerst ein Profil anmelden."
        End If

        Dim passwordBytes As Byte() = Nothing
        Try
            passwordBytes = SessionManager.GetDefaultFilePasswordBytes()

            If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then
                Return "Im Profil ist kein Standard-Dateipasswort gespeichert."
            End If

            Return String.Empty
        Catch
            Return "Das Profil-Standardpasswort ist nicht verfügbar."
        Finally
            ' The password bytes are read only to test for presence, so they are handed to
            ' SecureZero on every path, including the early returns and the catch.
            HeimdallCrypto.SecureZero(passwordBytes)
        End Try
    End Function

    Private Function CanScanArchive() As Boolean
        Return String.IsNullOrWhiteSpace(GetArchiveScanMissingReason())
    End Function

    Private Function CanValidateArchive() As Boolean
        Return String.IsNullOrWhiteSpace(GetArchiveValidateMissingReason())
    End Function

    Private Function GetArchiveScanMissingReason() As String
        If txtFile Is Nothing OrElse String.IsNullOrWhiteSpace(txtFile.Text) Then
            Return "Bitte zuerst ein HCA-Archiv auswählen."
        End If

        If Not File.Exists(txtFile.Text.Trim()) Then
            Return "Das gewählte Archiv wurde nicht gefunden."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds on the scan check, so a missing or absent archive is reported before any password
    ''' problem.
    ''' </summary>
    Private Function GetArchiveValidateMissingReason() As String
        Dim scanMissing As String = GetArchiveScanMissingReason()
        If Not String.IsNullOrWhiteSpace(scanMissing) Then
            Return scanMissing
        End If

        If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked = True Then
            Dim profilePasswordMissing As String = GetProfileStandardPasswordMissingReason()
            If Not String.IsNullOrWhiteSpace(profilePasswordMissing) Then
                Return profilePasswordMissing
            End If
        Else
            If txtPassword Is Nothing OrElse String.IsNullOrWhiteSpace(txtPassword.Password) Then
                Return "Bitte ein Passwort eingeben."
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same credential checks as validation plus a required output folder; unlike the scan check it
    ''' tests File.Exists on the untrimmed text.
    ''' </summary>
    Private Function GetArchiveStartMissingReason() As String
        If txtFile Is Nothing OrElse String.IsNullOrWhiteSpace(txtFile.Text) Then
            Return "Bitte zuerst ein Archiv auswählen."
        End If

        If Not File.Exists(txtFile.Text) Then
            Return "Das gewählte Archiv wurde nicht gefunden."
        End If

        If txtOutputFolder Is Nothing OrElse String.IsNullOrWhiteSpace(txtOutputFolder.Text) Then
            Return "Bitte einen Ausgabeordner wählen."
        End If

        If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked = True Then
            Dim profilePasswordMissing As String = GetProfileStandardPasswordMissingReason()
            If Not String.IsNullOrWhiteSpace(profilePasswordMissing) Then
                Return profilePasswordMissing
            End If
        Else
            If txtPassword Is Nothing OrElse String.IsNullOrWhiteSpace(txtPassword.Password) Then
                Return "Bitte ein Passwort eingeben."
            End If
        End If

        Return String.Empty
    End Function

    Private Sub BtnBrowse_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        ' CheckFileExists makes the dialog itself reject names of files that do not exist;
        ' choosing a file immediately re-evaluates the start zone.
        Dim dlg As New OpenFileDialog() With {
            .Filter = "Heimdall Archive (*.hca)|*.hca|Alle Dateien (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }

        If dlg.ShowDialog() = True Then
            txtFile.Text = dlg.FileName
            UpdateArchiveStartZoneState()
        End If
    End Sub

    Private Sub BtnBrowseOutput_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        Dim dlg As New OpenFolderDialog()
        If dlg.ShowDialog() = True Then
            txtOutputFolder.Text = dlg.FolderName
            UpdateArchiveStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Resets both the live log and the error list and returns to the full-log view; ignored while
    ''' an operation runs.
    ''' </summary>
    Private Sub BtnClear_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        _liveLogLines.Clear()
        _operationErrors.Clear()
        _showErrorsOnly = False
        lstLog?.Items.Clear()
        UpdateLogFilterButtons()
    End Sub

    ''' <summary>
    ''' Prepares the log for a new operation: errors are always cleared, while the live lines are
    ''' kept when the caller passes False, as both extract handlers do.
    ''' </summary>
    Private Sub BeginOperationLog(ByVal clearLiveLog As Boolean)
        If clearLiveLog Then _liveLogLines.Clear()

        _operationErrors.Clear()
        _showErrorsOnly = False
        UpdateLogFilterButtons()
        RenderLiveLog()
    End Sub

    ''' <summary>
    ''' Adds one error to the structured list, replacing Nothing texts with empty strings, and
    ''' updates the error button count. The list box is re-rendered only when it currently shows the
    ''' error view.
    ''' </summary>
    Private Sub RegisterOperationError(ByVal currentIndex As Integer,
                                       ByVal totalCount As Integer,
                                       ByVal sourcePath As String,
                                       ByVal outputPath As String,
                                       ByVal message As String)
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
    ''' The error view cannot be opened without errors, which matches the button being disabled in
    ''' that case.
    ''' </summary>
    Private Sub BtnShowErrorLog_Click(sender As Object, e As RoutedEventArgs)
        If _operationErrors.Count = 0 Then Return

        _showErrorsOnly = True
        UpdateLogFilterButtons()
        RenderErrorLog()
    End Sub

    ''' <summary>
    ''' Highlights the active view: the selected button is semi-bold at full opacity, the other one
    ''' normal weight and dimmed, and the error button shows the current count, for example "Fehler
    ''' (3)".
    ''' </summary>
    Private Sub UpdateLogFilterButtons()
        If btnShowAllLog IsNot Nothing Then
            btnShowAllLog.FontWeight = If(_showErrorsOnly, FontWeights.Normal, FontWeights.SemiBold)
            btnShowAllLog.Opacity = If(_showErrorsOnly, 0.72, 1.0)
        End If

        If btnShowErrorLog IsNot Nothing Then
            btnShowErrorLog.Content = $"Fehler ({_operationErrors.Count})"
            btnShowErrorLog.IsEnabled = (_operationErrors.Count > 0)
            btnShowErrorLog.FontWeight = If(_showErrorsOnly, FontWeights.SemiBold, FontWeights.Normal)
            btnShowErrorLog.Opacity = If(_showErrorsOnly OrElse _operationErrors.Count = 0, 1.0, 0.82)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the list box content with the stored live lines; used when switching back from the
    ''' error view and when an operation starts.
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
    ''' Renders each error as five lines: a header, source, output, message and a blank separator.
    ''' An index with a positive total gives "Eintrag 4 von 10", an index alone gives "Eintrag 4",
    ''' and index 0, as used by the click handlers' catch blocks, gives a general error header.
    ''' </summary>
    Private Sub RenderErrorLog()
        If lstLog Is Nothing Then Return

        lstLog.Items.Clear()

        For Each errorInfo In _operationErrors
            If errorInfo.CurrentIndex > 0 AndAlso errorInfo.TotalCount > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {errorInfo.CurrentIndex} von {errorInfo.TotalCount} ***")
            ElseIf errorInfo.CurrentIndex > 0 Then
                lstLog.Items.Add($"*** Fehler bei Eintrag {errorInfo.CurrentIndex} ***")
            Else
                lstLog.Items.Add("*** Allgemeiner Fehler ***")
            End If

            lstLog.Items.Add($"Quelle: {SafeLogText(errorInfo.SourcePath)}")
            lstLog.Items.Add($"Ausgabe: {SafeLogText(errorInfo.OutputPath)}")
            lstLog.Items.Add($"Fehler: {SafeLogText(errorInfo.Message)}")
            lstLog.Items.Add(String.Empty)
        Next

        ' Selects and shows the first line so the view opens at the top of the error list instead
        ' of the end.
        If lstLog.Items.Count > 0 Then
            lstLog.SelectedIndex = 0
            lstLog.ScrollIntoView(lstLog.Items(0))
        End If
    End Sub

    ''' <summary>
    ''' Shows "-" for empty or whitespace-only values so every error block has the same lines.
    ''' </summary>
    Private Shared Function SafeLogText(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Runs on a worker thread: rescans the archive without a key to get offsets and headers, then
    ''' opens one read stream and validates every entry with its resolved key. Each entry gets
    ''' status and message set; failures are counted and reported but do not stop the loop.
    ''' </summary>
    Private Function ValidateArchiveWorker(archivePath As String,
                                           keyContext As ArchiveKeyContext,
                                           progress As IProgress(Of WorkProgressInfo)) As WorkerResult
        Dim result As New WorkerResult() With {
            .Entries = New List(Of ArchiveEntryScanInfo)(),
            .LogLines = New List(Of String)()
        }

        ReportLogLines(progress,
                       New List(Of String) From {
                           "=== Archivprüfung gestartet ===",
                           "Datei: " & archivePath,
                           "Archivstruktur wird gelesen ...",
                           ""
                       },
                       True)

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = "Archivstruktur wird gelesen ...",
                .IsIndeterminate = True
            })
        End If

        ' The scan runs with no key and without verbose logging, so it only walks the envelopes;
        ' it can throw, for example when the file cannot be opened, and that ends the whole
        ' operation in the caller's catch.
        Dim scanResult = ScanArchiveEntries(archivePath, Nothing, False, progress)
        result.Entries = scanResult.Entries

        ReportLogLines(progress,
                       New List(Of String) From {
                           $"Archivstruktur gelesen. Einträge: {result.Entries.Count}",
                           ""
                       },
                       True)

        Dim successCount As Integer = 0
        Dim errorCount As Integer = 0
        Dim total As Integer = result.Entries.Count
        Dim currentIndex As Integer = 0

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = $"Prüfe 0 von {total} ...",
                .Current = 0,
                .Total = total,
                .IsIndeterminate = total <= 1
            })
        End If

        ' One read stream is shared for all entries; each iteration seeks to the entry's offset,
        ' so a failed entry cannot leave the next one reading from a wrong position.
        Using archiveStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            For Each itemInfo In result.Entries
                currentIndex += 1

                If progress IsNot Nothing Then
                    progress.Report(New WorkProgressInfo With {
                        .StatusText = $"Prüfe {currentIndex} von {total} ...",
                        .Current = currentIndex,
                        .Total = total,
                        .IsIndeterminate = total <= 1
                    })
                End If

                ReportArchiveEntryLog(progress, currentIndex, total,
                                      BuildEntryOutputText(itemInfo),
                                      BuildEntrySizeText(itemInfo),
                                      "-",
                                      "Prüfung gestartet")

                Dim keyBytes As Byte() = Nothing
                Dim kdfStatus As String = "-"

                Try
                    ' An entry from an aborted scan has no header, so this call throws
                    ' ArgumentNullException and the entry is counted as an error with the
                    ' exception's own message.
                    Dim keyResolveResult = ResolveEntryKeyWithStatus(itemInfo.Header, keyContext)
                    keyBytes = keyResolveResult.Key
                    kdfStatus = keyResolveResult.KdfStatus

                    archiveStream.Position = itemInfo.Offset

                    Dim validation = HeimdallCrypto.ValidateStream(archiveStream, keyBytes, True, False)

                    If validation IsNot Nothing AndAlso validation.IsSuccess Then
                        Dim nextOffset = itemInfo.Offset + itemInfo.EnvelopeLength

                        ' A successful validation must end exactly where the scan measured the
                        ' envelope end; entry at offset 100 with length 250 must leave the stream
                        ' at 350, otherwise it is reported as a structure error.
                        If itemInfo.EnvelopeLength <= 0 OrElse archiveStream.Position <> nextOffset Then
                            Throw New InvalidDataException("Archiveintrag endet nicht an der erwarteten Position.")
                        End If

                        itemInfo.Metadata = validation.Metadata
                        itemInfo.Status = "OK"
                        itemInfo.Message = "Inhalt vollständig geprüft"
                        successCount += 1

                        ' The last argument adds a blank line after every entry except the last.
                        ReportArchiveEntryUpdateLog(progress,
                                                     $"Lesen: {kdfStatus}",
                                                     "OK",
                                                     currentIndex < total)
                    Else
                        ' A missing validation result is treated as a structure error with its own
                        ' message.
                        itemInfo.Status = BuildStatusFromValidation(If(validation Is Nothing, HeimdallCrypto.EnvelopeValidationStatus.StructureError, validation.Status))
                        itemInfo.Message = If(validation Is Nothing, "Validierung fehlgeschlagen.", validation.Message)
                        errorCount += 1
                        ReportOperationError(progress, currentIndex, total, archivePath, BuildEntryOutputText(itemInfo), itemInfo.Message)
                        ReportArchiveEntryUpdateLog(progress,
                                                     $"Lesen: {kdfStatus}",
                                                     $"Fehler - {itemInfo.Message}",
                                                     currentIndex < total)
                    End If
                Catch ex As Exception
                    itemInfo.Status = BuildErrorStatus(ex)
                    itemInfo.Message = ClassifyException(ex)
                    errorCount += 1
                    ReportOperationError(progress, currentIndex, total, archivePath, BuildEntryOutputText(itemInfo), itemInfo.Message)

                    ReportArchiveEntryUpdateLog(progress,
                                                 $"Lesen: {kdfStatus}",
                                                 $"Fehler - {itemInfo.Message}",
                                                 currentIndex < total)
                Finally
                    ' The derived key belongs to this iteration only; the cache holds its own
                    ' copy, so it can be passed to SecureZero here without affecting later cache
                    ' hits.
                    HeimdallCrypto.SecureZero(keyBytes)
                End Try
            Next
        End Using

        result.SuccessCount = successCount
        result.ErrorCount = errorCount

        ReportLogLines(progress,
                       New List(Of String) From {
                           "",
                           "=== Archivprüfung abgeschlossen ===",
                           $"OK: {successCount} | Fehler: {errorCount}"
                       },
                       True)

        Return result
    End Function

    ''' <summary>
    ''' Extracts the grid entries whose indexes are listed. The archive is rescanned first, so
    ''' indexes refer to the current file order; an index with no matching entry is logged as an
    ''' error and the loop continues with the next one.
    ''' </summary>
    Private Function ExtractSelectedWorker(archivePath As String,
                                           outputFolder As String,
                                           keyContext As ArchiveKeyContext,
                                           structuredMode As Boolean,
                                           selectedIndexes As List(Of Integer),
                                           progress As IProgress(Of WorkProgressInfo)) As WorkerResult
        Dim result As New WorkerResult() With {
            .Entries = New List(Of ArchiveEntryScanInfo)(),
            .LogLines = New List(Of String)()
        }

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = "Archiv wird analysiert ...",
                .IsIndeterminate = True
            })
        End If

        ' The rescan gives fresh offsets and envelope lengths; the grid items only carry their
        ' index, not a position in the file.
        Dim scanResult = ScanArchiveEntries(archivePath, Nothing, False, progress)
        result.Entries = scanResult.Entries

        Dim successCount As Integer = 0
        Dim errorCount As Integer = 0
        ' Progress counts selected entries, so with three selected rows it runs from 0 of 3 to 3
        ' of 3 regardless of archive size.
        Dim total As Integer = selectedIndexes.Count
        Dim currentIndex As Integer = 0

        ReportLogLines(progress,
                       New List(Of String) From {
                           "=== Entpacken ausgewählter Einträge gestartet ===",
                           "Modus: " & If(structuredMode, "Struktur wiederherstellen", "Flach entpacken"),
                           ""
                       },
                       True)

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = $"Entpacke 0 von {total} ...",
                .Current = 0,
                .Total = total,
                .IsIndeterminate = total <= 1
            })
        End If

        For Each selectedIndex In selectedIndexes
            currentIndex += 1

            If progress IsNot Nothing Then
                progress.Report(New WorkProgressInfo With {
                    .StatusText = $"Entpacke {currentIndex} von {total} ...",
                    .Current = currentIndex,
                    .Total = total,
                    .IsIndeterminate = total <= 1
                })
            End If

            ' Matches on the scan index, which numbers entries 1, 2, 3 in file order, the same
            ' value the grid rows carry.
            Dim itemInfo = result.Entries.FirstOrDefault(Function(x) x.Index = selectedIndex)
            If itemInfo Is Nothing Then
                errorCount += 1
                ReportOperationError(progress, currentIndex, total, $"Archiveintrag {selectedIndex}", outputFolder, "Eintrag nicht gefunden")
                ReportArchiveEntryLog(progress, currentIndex, total,
                                     $"Archiveintrag {selectedIndex}",
                                     "-",
                                     "-",
                                     "Fehler - Eintrag nicht gefunden")
                Continue For
            End If

            Try
                Dim extractResult = ExtractEntry(itemInfo, archivePath, keyContext, outputFolder, structuredMode)
                itemInfo.Status = "Entpackt"
                itemInfo.Message = "Datei erfolgreich entpackt"
                successCount += 1

                ReportArchiveEntryLog(progress, currentIndex, total,
                                     extractResult.OutputPath,
                                     BuildEntrySizeText(itemInfo),
                                     $"Lesen: {extractResult.KdfStatus}",
                                     "OK")
            Catch ex As Exception
                itemInfo.Status = BuildErrorStatus(ex)
                itemInfo.Message = ClassifyException(ex)
                errorCount += 1
                ReportOperationError(progress, currentIndex, total, BuildEntryOutputText(itemInfo), outputFolder, itemInfo.Message)
                ReportArchiveEntryLog(progress, currentIndex, total,
                                     BuildEntryOutputText(itemInfo),
                                     BuildEntrySizeText(itemInfo),
                                     "Lesen: -",
                                     $"Fehler - {itemInfo.Message}")
            End Try
        Next

        ReportLogLines(progress,
                       New List(Of String) From {
                           "",
                           "=== Entpacken ausgewählter Einträge abgeschlossen ===",
                           $"Erfolgreich: {successCount} | Fehler: {errorCount}"
                       },
                       True)

        Return result
    End Function

    ''' <summary>
    ''' Extracts every entry found by a fresh scan, continuing after individual failures and
    ''' counting successes and errors. An empty archive only logs a note and returns zero counts.
    ''' </summary>
    Private Function ExtractAllWorker(archivePath As String,
                                      outputFolder As String,
                                      keyContext As ArchiveKeyContext,
                                      structuredMode As Boolean,
                                      progress As IProgress(Of WorkProgressInfo)) As WorkerResult
        Dim result As New WorkerResult() With {
            .Entries = New List(Of ArchiveEntryScanInfo)(),
            .LogLines = New List(Of String)()
        }

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = "Archiv wird analysiert ...",
                .IsIndeterminate = True
            })
        End If

        Dim scanResult = ScanArchiveEntries(archivePath, Nothing, False, progress)
        result.Entries = scanResult.Entries

        If result.Entries.Count = 0 Then
            ReportLogLines(progress, New List(Of String) From {"Keine Einträge zum Entpacken gefunden."}, True)
            Return result
        End If

        Dim successCount As Integer = 0
        Dim errorCount As Integer = 0
        Dim total As Integer = result.Entries.Count
        Dim currentIndex As Integer = 0

        ReportLogLines(progress,
                       New List(Of String) From {
                           "=== Entpacken gestartet ===",
                           "Modus: " & If(structuredMode, "Struktur wiederherstellen", "Flach entpacken"),
                           ""
                       },
                       True)

        If progress IsNot Nothing Then
            progress.Report(New WorkProgressInfo With {
                .StatusText = $"Entpacke 0 von {total} ...",
                .Current = 0,
                .Total = total,
                .IsIndeterminate = total <= 1
            })
        End If

        For Each itemInfo In result.Entries
            currentIndex += 1

            If progress IsNot Nothing Then
                progress.Report(New WorkProgressInfo With {
                    .StatusText = $"Entpacke {currentIndex} von {total} ...",
                    .Current = currentIndex,
                    .Total = total,
                    .IsIndeterminate = total <= 1
                })
            End If

            Try
                Dim extractResult = ExtractEntry(itemInfo, archivePath, keyContext, outputFolder, structuredMode)
                itemInfo.Status = "Entpackt"
                itemInfo.Message = "Datei erfolgreich entpackt"
                successCount += 1

                ReportArchiveEntryLog(progress, currentIndex, total,
                                     extractResult.OutputPath,
                                     BuildEntrySizeText(itemInfo),
                                     $"Lesen: {extractResult.KdfStatus}",
                                     "OK")
            Catch ex As Exception
                itemInfo.Status = BuildErrorStatus(ex)
                itemInfo.Message = ClassifyException(ex)
                errorCount += 1
                ReportOperationError(progress, currentIndex, total, BuildEntryOutputText(itemInfo), outputFolder, itemInfo.Message)

                ReportArchiveEntryLog(progress, currentIndex, total,
                                     BuildEntryOutputText(itemInfo),
                                     BuildEntrySizeText(itemInfo),
                                     "Lesen: -",
                                     $"Fehler - {itemInfo.Message}")
            End Try
        Next

        ReportLogLines(progress,
                       New List(Of String) From {
                           "",
                           "=== Entpacken abgeschlossen ===",
                           $"Erfolgreich: {successCount} | Fehler: {errorCount}"
                       },
                       True)

        Return result
    End Function

    ''' <summary>
    ''' Walks the archive envelope by envelope from the current position to the end, recording
    ''' offset, length, header and status for each. With a key context it also validates each entry
    ''' to read metadata; without one it only skips envelopes. The first entry that cannot be read
    ''' is recorded as an error and ends the walk.
    ''' </summary>
    Private Function ScanArchiveEntries(archivePath As String,
                                        keyContext As ArchiveKeyContext,
                                        verbose As Boolean,
                                        progress As IProgress(Of WorkProgressInfo)) As ScanResult
        Dim result As New ScanResult() With {
            .Entries = New List(Of ArchiveEntryScanInfo)(),
            .LogLines = New List(Of String)()
        }

        Using archiveStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim currentIndex = 0

            If verbose Then
                ReportLogLines(progress, New List(Of String) From {
                               "=== Archivanalyse gestartet ===",
                               "Datei: " & archivePath,
                               "Größe: " & FormatByteSize(archiveStream.Length),
                               ""
                           }, True)
            End If

            If progress IsNot Nothing Then
                progress.Report(New WorkProgressInfo With {
                                .StatusText = "Archiv wird analysiert ...",
                                .IsIndeterminate = True
                            })
            End If

            ' Each iteration must advance the stream, which the length check further down
            ' enforces.
            While archiveStream.Position < archiveStream.Length
                Dim entryStartPosition As Long = archiveStream.Position
                currentIndex += 1

                If progress IsNot Nothing Then
                    progress.Report(New WorkProgressInfo With {
                                    .StatusText = $"Analysiere Eintrag {currentIndex} ...",
                                    .IsIndeterminate = True
                                })
                End If

                Try
                    ' The stream is set back to the entry start before validating or skipping, so
                    ' the walk does not rely on how far this header read moved the position.
                    Dim headerInfo = HeimdallCrypto.PeekHeaderFromStream(archiveStream)

                    Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                    Dim statusText As String = "Nur Header"
                    Dim messageText As String = "Header lesbar"
                    Dim kdfStatus As String = "nicht geprüft"
                    Dim envelopeLength As Long

                    If keyContext IsNot Nothing Then
                        Dim keyBytes As Byte() = Nothing
                        Try
                            Dim keyResolveResult = ResolveEntryKeyWithStatus(headerInfo, keyContext)
                            keyBytes = keyResolveResult.Key
                            kdfStatus = keyResolveResult.KdfStatus

                            ' Validation with the key reads the whole envelope; on success the
                            ' stream is left at its end, which then defines the envelope length.
                            archiveStream.Position = entryStartPosition
                            Dim validation = HeimdallCrypto.ValidateStream(archiveStream, keyBytes, False, False)
                            If validation IsNot Nothing Then
                                metadata = validation.Metadata
                                statusText = BuildStatusFromValidation(validation.Status)
                                messageText = validation.Message
                            End If

                            ' A failed validation may stop anywhere inside the envelope, so the
                            ' stream is rewound and the envelope skipped to reach the next entry.
                            If validation Is Nothing OrElse Not validation.IsSuccess Then
                                archiveStream.Position = entryStartPosition
                                HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)
                            End If
                        Catch ex As Exception
                            ' Wenn der Envelope schon während des Validierens verbraucht wurde,
                            ' muss trotzdem an die nächste Position weitergesprungen werden.
                            archiveStream.Position = entryStartPosition
                            HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)

                            If headerInfo.HasEncryptedMetadata Then
                                messageText = ClassifyException(ex)
                            Else
                                messageText = "Keine Metadaten"
                            End If
                        Finally
                            HeimdallCrypto.SecureZero(keyBytes)
                        End Try
                    Else
                        ' Without a key only the envelope structure is skipped; the message tells
                        ' whether the entry carries encrypted metadata that would need a password.
                        archiveStream.Position = entryStartPosition
                        HeimdallCrypto.SkipEnvelopeFromStream(archiveStream)

                        If headerInfo.HasEncryptedMetadata Then
                            messageText = "Metadaten verschlüsselt / kein Passwort"
                            kdfStatus = "kein Schlüssel"
                        Else
                            messageText = "Keine Metadaten"
                            kdfStatus = "nicht nötig"
                        End If
                    End If

                    ' Length is the distance the stream moved for this entry; an entry starting at
                    ' 1000 and ending at 1450 has length 450.
                    envelopeLength = archiveStream.Position - entryStartPosition

                    ' Ein Eintrag darf niemals die Länge 0 haben.
                    ' Bei 0 entsteht eine Endlosschleife beim Scan.
                    If envelopeLength <= 0 Then
                        Throw New InvalidDataException("Archiveintrag besitzt eine ungültige Länge.")
                    End If

                    Dim entryInfo As New ArchiveEntryScanInfo With {
                    .Index = currentIndex,
                    .Offset = entryStartPosition,
                    .EnvelopeLength = envelopeLength,
                    .Header = headerInfo,
                    .Metadata = metadata,
                    .Status = statusText,
                    .Message = messageText
                }

                    result.Entries.Add(entryInfo)

                    If verbose Then
                        ' During the scan the total is unknown, so the current index is passed as
                        ' both count and total.
                        ReportArchiveEntryLog(progress, currentIndex, currentIndex,
                                              BuildEntryOutputText(entryInfo),
                                              BuildEntrySizeText(entryInfo),
                                              kdfStatus,
                                              statusText & " - " & messageText)
                    End If
                Catch ex As Exception
                    ' The error entry has no header, length or metadata; later steps that need a
                    ' header fail on it with their own errors.
                    Dim entryInfo As New ArchiveEntryScanInfo With {
                    .Index = currentIndex,
                    .Offset = entryStartPosition,
                    .Status = BuildErrorStatus(ex),
                    .Message = ClassifyException(ex)
                }

                    result.Entries.Add(entryInfo)

                    If verbose Then
                        ' A total of 0 makes the error view print the entry number without "von".
                        ReportOperationError(progress, currentIndex, 0, archivePath, $"Archiveintrag {currentIndex}", entryInfo.Message)
                        ReportArchiveEntryLog(progress, currentIndex, currentIndex,
                                              $"Archiveintrag {currentIndex}",
                                              "-",
                                              "-",
                                              "Fehler - " & entryInfo.Message)
                        ReportLogLines(progress, New List(Of String) From {"Archivanalyse an dieser Stelle abgebrochen."}, True)
                    End If

                    ' After an unreadable entry the start of the next one is unknown, so the walk
                    ' stops here and the list holds only entries up to and including the failed
                    ' one.
                    Exit While
                End Try
            End While

            If verbose Then
                ReportLogLines(progress, New List(Of String) From {
                               "",
                               "=== Archivanalyse abgeschlossen ==="
                           }, True)
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Decrypts one entry into a temporary file next to the outputs, verifies that the envelope
    ''' ended where the scan measured, and only then moves the file to its final name. Throws on any
    ''' failure; the key is handed to SecureZero and a leftover temporary file is deleted in all
    ''' cases.
    ''' </summary>
    Private Function ExtractEntry(entry As ArchiveEntryScanInfo,
                                  archivePath As String,
                                  keyContext As ArchiveKeyContext,
                                  outputFolder As String,
                                  structuredMode As Boolean) As ExtractEntryResult
        If entry Is Nothing Then
            Throw New ArgumentNullException(NameOf(entry))
        End If

        If entry.Header Is Nothing Then
            Throw New InvalidDataException("Archiveintrag besitzt keinen lesbaren Header.")
        End If

        Directory.CreateDirectory(outputFolder)

        Dim keyBytes As Byte() = Nothing
        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
        Dim kdfStatus As String = "-"
        ' A new GUID per call keeps temporary names distinct, and the leading dot and .tmp suffix
        ' set them apart from extracted files.
        Dim tempPath As String = Path.Combine(outputFolder, $".heimdall_extract_{Guid.NewGuid():N}.tmp")

        Try
            Dim keyResolveResult = ResolveEntryKeyWithStatus(entry.Header, keyContext)
            keyBytes = keyResolveResult.Key
            kdfStatus = keyResolveResult.KdfStatus

            Using archiveStream As New FileStream(archivePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                archiveStream.Position = entry.Offset

                ' CreateNew throws rather than overwrite an existing file; the temporary stream is
                ' flushed to disk before it is closed.
                Using tempStream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    HeimdallCrypto.DecryptEnvelopeFromStream(archiveStream, tempStream, keyBytes, metadata)
                    tempStream.Flush(True)
                End Using

                Dim expectedEnvelopeEnd As Long = entry.Offset + entry.EnvelopeLength

                ' The end check runs after the decrypted data was written, so a mismatch leaves
                ' only the temporary file, which the Finally block removes.
                If entry.EnvelopeLength <= 0 OrElse archiveStream.Position <> expectedEnvelopeEnd Then
                    Throw New InvalidDataException("Archiveintrag endet nicht an der erwarteten Position.")
                End If
            End Using

            entry.Metadata = metadata

            Dim outputPath As String

            ' Structured mode rebuilds the stored relative path below the output folder and checks
            ' the resolved result still lies inside it; flat mode uses only a file name directly
            ' in the output folder.
            If structuredMode Then
                Dim relativeOutputPath As String = BuildSafeRelativeOutputPath(entry.Index, metadata)
                Dim fullPath As String = Path.Combine(outputFolder, relativeOutputPath)
                Dim safeFinalPath As String = EnsurePathInsideBaseFolder(outputFolder, fullPath)
                Dim targetDirectory As String = Path.GetDirectoryName(safeFinalPath)

                If String.IsNullOrWhiteSpace(targetDirectory) Then
                    Throw New InvalidDataException("Zielordner konnte nicht bestimmt werden.")
                End If

                Directory.CreateDirectory(targetDirectory)
                ' An existing file is never replaced; a numbered variant is chosen instead.
                outputPath = EnsureUniquePath(safeFinalPath)
            Else
                Dim targetFileName As String = BuildFlatOutputFileName(entry.Index, metadata)
                outputPath = EnsureUniquePath(Path.Combine(outputFolder, targetFileName))
            End If

            File.Move(tempPath, outputPath)
            ' Clearing the path tells the Finally block that the temporary file now is the output
            ' and must not be deleted.
            tempPath = Nothing

            Return New ExtractEntryResult With {
                .OutputPath = outputPath,
                .KdfStatus = kdfStatus
            }
        Finally
            HeimdallCrypto.SecureZero(keyBytes)

            ' A failed delete is ignored so it cannot hide the exception that caused it.
            If Not String.IsNullOrWhiteSpace(tempPath) Then
                Try
                    If File.Exists(tempPath) Then File.Delete(tempPath)
                Catch
                    ' Temporäre Datei später dem System überlassen.
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Prefers the stored file name, then the last part of the relative path, then a numbered
    ''' fallback; entry 7 without metadata becomes "entry_0007.bin". The result is cleaned by
    ''' MakeSafeLeafFileName.
    ''' </summary>
    Private Function BuildFlatOutputFileName(entryIndex As Integer,
                                             metadata As HeimdallCrypto.EntryMetadata) As String
        Dim fileName As String = Nothing

        If metadata IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(metadata.FileName) Then
                fileName = metadata.FileName
            ElseIf Not String.IsNullOrWhiteSpace(metadata.RelativePath) Then
                fileName = Path.GetFileName(metadata.RelativePath)
            End If
        End If

        If String.IsNullOrWhiteSpace(fileName) Then
            fileName = $"entry_{entryIndex:0000}.bin"
        End If

        Return MakeSafeLeafFileName(fileName)
    End Function

    ''' <summary>
    ''' Prefers the stored relative path, then the file name, then the numbered fallback, and
    ''' rebuilds it from cleaned segments. For "../docs\a:b.txt" the ".." segment is dropped and ':'
    ''' is replaced, giving "docs\a_b.txt".
    ''' </summary>
    Private Function BuildSafeRelativeOutputPath(entryIndex As Integer,
                                                 metadata As HeimdallCrypto.EntryMetadata) As String
        Dim relativePath As String = Nothing

        If metadata IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(metadata.RelativePath) Then
                relativePath = metadata.RelativePath
            ElseIf Not String.IsNullOrWhiteSpace(metadata.FileName) Then
                relativePath = metadata.FileName
            End If
        End If

        If String.IsNullOrWhiteSpace(relativePath) Then
            relativePath = $"entry_{entryIndex:0000}.bin"
        End If

        ' Both slash kinds become the platform separator, so paths stored with either style split
        ' the same way.
        relativePath = relativePath.Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar)

        Dim rawSegments = relativePath.Split(Path.DirectorySeparatorChar)
        Dim safeSegments As New List(Of String)()

        For Each segment In rawSegments
            If String.IsNullOrWhiteSpace(segment) Then
                Continue For
            End If

            Dim trimmed As String = segment.Trim()
            ' Empty, "." and ".." segments are dropped, so the joined path cannot name a parent of
            ' the output folder by itself.
            If trimmed = "." OrElse trimmed = ".." Then
                Continue For
            End If

            safeSegments.Add(MakeSafeLeafFileName(trimmed))
        Next

        ' A path made only of dropped segments, such as "../..", falls back to the numbered file
        ' name.
        If safeSegments.Count = 0 Then
            safeSegments.Add($"entry_{entryIndex:0000}.bin")
        End If

        Return Path.Combine(safeSegments.ToArray())
    End Function

    ''' <summary>
    ''' Resolves both paths and requires the target to start with the base folder plus a separator,
    ''' compared without regard to case. The trailing separator keeps "C:\out2\x" from passing for
    ''' base "C:\out". Returns the resolved target path.
    ''' </summary>
    Private Function EnsurePathInsideBaseFolder(baseFolder As String,
                                                targetPath As String) As String
        Dim basePath As String = Path.GetFullPath(baseFolder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If

        Dim fullTargetPath As String = Path.GetFullPath(targetPath)
        If Not fullTargetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Zielpfad liegt außerhalb des Ausgabeordners.")
        End If

        Return fullTargetPath
    End Function

    ''' <summary>
    ''' Appends _1, _2 and so on before the extension until a free name is found; if "report.txt"
    ''' and "report_1.txt" exist the result is "report_2.txt".
    ''' </summary>
    Private Function EnsureUniquePath(pathValue As String) As String
        If Not File.Exists(pathValue) Then
            Return pathValue
        End If

        Dim directoryPart As String = Path.GetDirectoryName(pathValue)
        Dim fileNameOnly As String = Path.GetFileNameWithoutExtension(pathValue)
        Dim extensionPart As String = Path.GetExtension(pathValue)
        Dim counter As Integer = 1
        Dim candidate As String

        Do
            candidate = Path.Combine(directoryPart, $"{fileNameOnly}_{counter}{extensionPart}")
            counter += 1
        Loop While File.Exists(candidate)

        Return candidate
    End Function

    ''' <summary>
    ''' Combines the presence check with the radio button's nullable IsChecked and takes the value
    ''' of the result.
    ''' </summary>
    Private Function IsStructuredExtractMode() As Boolean
        Return (rbExtractStructured IsNot Nothing AndAlso rbExtractStructured.IsChecked).Value
    End Function

    ''' <summary>
    ''' Maps each validation status to the German label shown in the grid; unknown values become the
    ''' generic "Fehler".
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
    ''' Throws instead of returning a reason, so the click handlers' catch logs the message as a
    ''' fatal error.
    ''' </summary>
    Private Function RequireArchivePath() As String
        Dim archivePath As String = txtFile.Text.Trim()

        If String.IsNullOrWhiteSpace(archivePath) Then
            Throw New InvalidOperationException("Bitte ein Archiv auswählen.")
        End If

        If Not File.Exists(archivePath) Then
            Throw New FileNotFoundException("Archiv wurde nicht gefunden.", archivePath)
        End If

        Return archivePath
    End Function

    ''' <summary>
    ''' Also creates the folder if needed and proves it is writable before any work starts.
    ''' </summary>
    Private Function RequireOutputFolder() As String
        Dim folderPath As String = txtOutputFolder.Text.Trim()
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Bitte einen Ausgabeordner auswählen.")
        End If

        EnsureOutputFolderWritable(folderPath)
        Return folderPath
    End Function

    ''' <summary>
    ''' Writes and deletes a one-byte file with a unique name to test access; permission and I/O
    ''' failures are rethrown as InvalidOperationException with the full folder path in the message.
    ''' </summary>
    Private Shared Sub EnsureOutputFolderWritable(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New InvalidOperationException("Der Ausgabeordner ist ungültig.")
        End If

        Dim fullFolderPath As String = Path.GetFullPath(folderPath)
        Dim testFilePath As String = Path.Combine(fullFolderPath, $".heimdall_write_test_{Guid.NewGuid():N}.tmp")

        Try
            If Not Directory.Exists(fullFolderPath) Then
                Directory.CreateDirectory(fullFolderPath)
            End If

            ' CreateNew makes sure the test never opens an existing file.
            Using stream As New FileStream(testFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                stream.WriteByte(0)
            End Using
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException($"Keine Schreibberechtigung für den Ausgabeordner:{Environment.NewLine}{fullFolderPath}", ex)
        Catch ex As IOException
            Throw New InvalidOperationException($"Der Ausgabeordner kann nicht beschrieben werden:{Environment.NewLine}{fullFolderPath}{Environment.NewLine}{ex.Message}", ex)
        Finally
            Try
                If File.Exists(testFilePath) Then File.Delete(testFilePath)
            Catch
                ' Schreibtestdatei später dem System überlassen.
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Turns a missing key context into an exception whose message depends on the chosen password
    ''' mode.
    ''' </summary>
    Private Function RequireArchiveKeyContext() As ArchiveKeyContext
        Dim keyContext As ArchiveKeyContext = BuildArchiveKeyContextOrNothing()

        If keyContext Is Nothing Then
            If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked = True Then
                Throw New InvalidOperationException("Im Profil ist kein Standard-Dateipasswort verfügbar. Bitte ein Passwort manuell eingeben.")
            End If

            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If

        Return keyContext
    End Function

    ''' <summary>
    ''' Builds the key context for the chosen mode or returns Nothing when no usable password is
    ''' available. The context owns its PasswordBytes, which ClearArchiveKeyContext later hands to
    ''' SecureZero.
    ''' </summary>
    Private Function BuildArchiveKeyContextOrNothing() As ArchiveKeyContext
        If rbUseLoginPassword IsNot Nothing AndAlso rbUseLoginPassword.IsChecked = True Then
            If Not SessionManager.IsLoggedIn Then
                Return Nothing
            End If

            ' These bytes become the context's PasswordBytes and stay alive until the operation's
            ' Finally clears the context; only an empty result is zeroed here.
            Dim loginPasswordBytes As Byte() = SessionManager.GetDefaultFilePasswordBytes()
            If loginPasswordBytes Is Nothing OrElse loginPasswordBytes.Length = 0 Then
                HeimdallCrypto.SecureZero(loginPasswordBytes)
                Return Nothing
            End If

            ' Fast mode, which enables the derived-key cache, is on unless the disable checkbox
            ' exists and is checked.
            Dim useFastMode As Boolean = (chkDisableKdfCache Is Nothing OrElse Not chkDisableKdfCache.IsChecked.GetValueOrDefault())

            Return New ArchiveKeyContext With {
                .UseLoginKey = True,
                .PasswordBytes = loginPasswordBytes,
                .UseFastMode = useFastMode,
                .KdfCache = If(useFastMode, New List(Of ArchiveKdfCacheEntry)(), Nothing)
            }
        End If

        Dim password As String = If(txtPassword Is Nothing, String.Empty, txtPassword.Password)
        If String.IsNullOrWhiteSpace(password) Then
            Return Nothing
        End If

        ' A manual password is converted to UTF-8 bytes; the cache list is created only when the
        ' disable checkbox is not checked, which matches the fast mode value.
        Dim manualContext As New ArchiveKeyContext With {
            .UseLoginKey = False,
            .PasswordBytes = Encoding.UTF8.GetBytes(password),
            .UseFastMode = (chkDisableKdfCache Is Nothing OrElse Not chkDisableKdfCache.IsChecked.GetValueOrDefault())
        }

        manualContext.KdfCache = If(
            chkDisableKdfCache IsNot Nothing AndAlso chkDisableKdfCache.IsChecked = True,
            Nothing,
            New List(Of ArchiveKdfCacheEntry)())

        Return manualContext
    End Function

    Private Sub chkShowAdvancedKdf_Checked(sender As Object, e As RoutedEventArgs)
        If bdAdvancedKdfOptions IsNot Nothing AndAlso chkShowAdvancedKdf IsNot Nothing Then
            bdAdvancedKdfOptions.Visibility = If(chkShowAdvancedKdf.IsChecked = True, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Hands the password bytes and every cached key to SecureZero and sets the caller's variable
    ''' to Nothing, so calling it twice or with Nothing is harmless.
    ''' </summary>
    Private Sub ClearArchiveKeyContext(ByRef keyContext As ArchiveKeyContext)
        If keyContext IsNot Nothing Then
            HeimdallCrypto.SecureZero(keyContext.PasswordBytes)
            ClearKdfCache(keyContext.KdfCache)
            keyContext = Nothing
        End If
    End Sub

    Private Function ResolveEntryKey(header As HeimdallCrypto.HeaderInfo,
                                     keyContext As ArchiveKeyContext) As Byte()
        Return ResolveEntryKeyWithStatus(header, keyContext).Key
    End Function


    ''' <summary>
    ''' Returns a key the caller owns and must clear, plus a log text saying whether it was derived
    ''' or reused. The context must hold password bytes and the header must use direct password
    ''' Argon2id with a non-empty salt, otherwise it throws. In fast mode a matching cache entry is
    ''' cloned instead of deriving again.
    ''' </summary>
    Private Function ResolveEntryKeyWithStatus(header As HeimdallCrypto.HeaderInfo,
                                               keyContext As ArchiveKeyContext) As KeyResolveResult
        If header Is Nothing Then
            Throw New ArgumentNullException(NameOf(header))
        End If

        If keyContext Is Nothing Then
            Throw New InvalidOperationException("Kein Schlüsselkontext verfügbar.")
        End If

        If keyContext.PasswordBytes Is Nothing OrElse keyContext.PasswordBytes.Length = 0 Then
            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidOperationException("Dieser Eintrag enthält keine KDF-Daten für direkte Passwortableitung.")
        End If

        If header.KdfSalt Is Nothing OrElse header.KdfSalt.Length = 0 Then
            Throw New InvalidDataException("KDF-Salt fehlt.")
        End If

        If keyContext.UseFastMode AndAlso keyContext.KdfCache IsNot Nothing AndAlso keyContext.KdfCache.Count > 0 Then
            Dim cachedEntry As ArchiveKdfCacheEntry =
                keyContext.KdfCache.FirstOrDefault(Function(entry) entry IsNot Nothing AndAlso entry.Matches(header))

            ' Only 32-byte cached keys are reused; the clone lets callers zero their copy without
            ' destroying the cached one.
            If cachedEntry IsNot Nothing AndAlso cachedEntry.Key IsNot Nothing AndAlso cachedEntry.Key.Length = 32 Then
                Return New KeyResolveResult With {
                    .Key = DirectCast(cachedEntry.Key.Clone(), Byte()),
                    .KdfStatus = WPFLernenUI.Heimdall.Helpers.OperationLogHelper.KdfReused()
                }
            End If
        End If

        Dim derivedKey As Byte()

        ' Bei der rein Passwort-bezogenen Entpackung muss derselbe Argon2id-Vorgang
        ' nicht für jeden Hca-Eintrag mehrfach ausgeführt werden. KDF-Salt + Parameter
        ' bleiben pro Archiv gleich, daher reicht ein kurzlebiger Schlüssel-Zwischenspeicher
        ' im RAM, damit nur der erste passende Eintrag die teure Ableitung durchführt.
        derivedKey = KeyDerivationService.DeriveKey(
            keyContext.PasswordBytes,
            header.KdfSalt,
            header.KdfMemoryKiB,
            header.KdfIterations,
            header.KdfParallelism)

        ' The derived key is cached as a copy, so the caller can clear the returned array after
        ' use.
        If keyContext.UseFastMode Then
            AddOrRefreshKdfCache(keyContext.KdfCache, header, derivedKey, Nothing)
        End If

        Return New KeyResolveResult With {
            .Key = derivedKey,
            .KdfStatus = OperationLogHelper.KdfNew()
        }
    End Function


    ''' <summary>
    ''' Stores a copy of the key and salt for the header's KDF parameters unless a matching entry
    ''' already exists. Calls with a missing cache, missing header or a key not 32 bytes long are
    ''' ignored; the metadata argument is not used.
    ''' </summary>
    Private Shared Sub AddOrRefreshKdfCache(cache As List(Of ArchiveKdfCacheEntry),
                                            header As HeimdallCrypto.HeaderInfo,
                                            key As Byte(),
                                            metadata As HeimdallCrypto.EntryMetadata)
        If cache Is Nothing OrElse header Is Nothing OrElse key Is Nothing OrElse key.Length <> 32 Then
            Return
        End If

        Dim existingEntry As ArchiveKdfCacheEntry =
            cache.FirstOrDefault(Function(entry) entry IsNot Nothing AndAlso entry.Matches(header))

        If existingEntry IsNot Nothing Then
            Return
        End If

        cache.Add(New ArchiveKdfCacheEntry With {
            .KdfName = header.KdfName,
            .MemoryKiB = header.KdfMemoryKiB,
            .Iterations = header.KdfIterations,
            .Parallelism = header.KdfParallelism,
            .Salt = If(header.KdfSalt Is Nothing, Array.Empty(Of Byte)(), DirectCast(header.KdfSalt.Clone(), Byte())),
            .Key = DirectCast(key.Clone(), Byte())
        })

        ' Evicts in insertion order: with 10 entries the eleventh addition removes entry 0 and
        ' hands its key and salt to SecureZero. Cache hits do not move an entry, so this is not a
        ' least-recently-used order.
        While cache.Count > MaxArchiveKdfCacheEntries
            Dim oldestEntry = cache(0)
            HeimdallCrypto.SecureZero(oldestEntry.Key)
            HeimdallCrypto.SecureZero(oldestEntry.Salt)
            cache.RemoveAt(0)
        End While
    End Sub

    ''' <summary>
    ''' Two Nothing arrays are equal, one Nothing is not. Otherwise all bytes are compared by OR-ing
    ''' their XOR differences, so every byte is visited even after a difference was found.
    ''' </summary>
    Private Shared Function ByteArraysEqual(a As Byte(), b As Byte()) As Boolean
        If a Is Nothing OrElse b Is Nothing Then
            Return (a Is Nothing AndAlso b Is Nothing)
        End If

        If a.Length <> b.Length Then
            Return False
        End If

        Dim diff As Integer = 0
        For i As Integer = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next

        Return (diff = 0)
    End Function

    ''' <summary>
    ''' Hands each cached key and salt to SecureZero before emptying the list; Nothing entries are
    ''' skipped.
    ''' </summary>
    Private Shared Sub ClearKdfCache(cache As List(Of ArchiveKdfCacheEntry))
        If cache Is Nothing Then Return

        For Each entry In cache
            If entry Is Nothing Then Continue For
            HeimdallCrypto.SecureZero(entry.Key)
            HeimdallCrypto.SecureZero(entry.Salt)
        Next

        cache.Clear()
    End Sub

    ''' <summary>
    ''' Keeps only the last path part and replaces every character the platform forbids in file
    ''' names with an underscore; empty input or an empty result becomes "restored_file".
    ''' </summary>
    Private Function MakeSafeLeafFileName(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then
            Return "restored_file"
        End If

        Dim leafFileName = Path.GetFileName(fileName.Trim())
        For Each invalidChar In Path.GetInvalidFileNameChars()
            leafFileName = leafFileName.Replace(invalidChar, "_"c)
        Next

        If String.IsNullOrWhiteSpace(leafFileName) Then
            leafFileName = "restored_file"
        End If

        Return leafFileName
    End Function

    ''' <summary>
    ''' Turns known exception types into short user messages; FileNotFoundException and
    ''' EndOfStreamException derive from IOException and get the file access message, anything else
    ''' shows its own message.
    ''' </summary>
    Private Function ClassifyException(ex As Exception) As String
        If TypeOf ex Is CryptographicException Then
            Return "Passwort falsch oder Eintrag manipuliert"
        End If

        If TypeOf ex Is InvalidDataException Then
            Return "Header oder Datenstruktur beschädigt"
        End If

        If TypeOf ex Is IOException Then
            Return "Datei konnte nicht gelesen oder geschrieben werden"
        End If

        Return ex.Message
    End Function

    ''' <summary>
    ''' Grid status label for an exception, using the same type order as ClassifyException.
    ''' </summary>
    Private Function BuildErrorStatus(ex As Exception) As String
        If TypeOf ex Is CryptographicException Then
            Return "Kryptografiefehler"
        End If

        If TypeOf ex Is InvalidDataException Then
            Return "Struktur-Fehler"
        End If

        If TypeOf ex Is IOException Then
            Return "Dateizugriffsfehler"
        End If

        Return "Fehler"
    End Function

    ''' <summary>
    ''' Sets the fixed tool tips once at construction; the archive content toggle gets its tool tip
    ''' in UpdateArchiveContentToggleButton because it changes with the state.
    ''' </summary>
    Private Sub ApplyStaticToolTips()
        SetHeimdallToolTip(btnScan, "Archiv analysieren",
                           "Liest die Struktur des HCA-Archivs ein und zeigt die erkannten Einträge an. " &
                           "Eine vollständige Inhaltsprüfung erfolgt über 'Archiv prüfen'.")
        SetHeimdallToolTip(btnValidateArchive, "Archiv prüfen",
                           "Prüft die Archiveinträge mit dem gewählten Passwort vollständig und meldet beschädigte " &
                           "oder nicht entschlüsselbare Einträge.")
        SetHeimdallToolTip(btnShowAllLog, "Alle Protokolleinträge",
                           "Zeigt alle Meldungen des aktuellen Protokolls an.")
        SetHeimdallToolTip(btnShowErrorLog, "Fehler anzeigen",
                           "Zeigt nur die während des aktuellen Vorgangs erfassten Fehler an.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren",
                           "Entfernt alle aktuell angezeigten Protokolleinträge und Fehlerhinweise.")

        SetHeimdallToolTip(rbUseLoginPassword, "Profil-Standardpasswort verwenden",
                           "Verwendet das im angemeldeten Profil hinterlegte Standard-Dateipasswort zum Prüfen " &
                           "und Entpacken des Archivs.")
        SetHeimdallToolTip(rbUseManualPassword, "Passwort manuell eingeben",
                           "Verwendet ein manuell eingegebenes Passwort, unabhängig vom angemeldeten Profil.")
        SetHeimdallToolTip(txtPassword, "Passwort",
                           "Passwort für die manuelle Archivprüfung und das Entpacken.")
        SetHeimdallToolTip(chkShowAdvancedKdf, "Erweiterte Schlüsselableitung",
                           "Blendet zusätzliche Einstellungen für die Schlüsselableitung ein. Im Normalfall ist " &
                           "keine Änderung erforderlich.")
        SetHeimdallToolTip(chkDisableKdfCache, "Schlüssel jedes Mal neu ableiten",
                           "Deaktiviert die Wiederverwendung passender Schlüsselableitungen. Verwenden, wenn ein " &
                           "Archiv trotz korrektem Passwort nicht geprüft oder entpackt werden kann; die " &
                           "Verarbeitung wird deutlich langsamer.")

        SetHeimdallToolTip(rbExtractFlat, "Flach entpacken",
                           "Speichert alle entpackten Dateien direkt im gewählten Ausgabeordner, ohne die im " &
                           "Archiv gespeicherte Ordnerstruktur wiederherzustellen.")
        SetHeimdallToolTip(rbExtractStructured, "Struktur wiederherstellen",
                           "Stellt beim Entpacken die im Archiv gespeicherte Ordnerstruktur innerhalb des Ausgabeordners wieder her.")

        SetHeimdallToolTip(txtFile, "Archivdatei",
                           "Pfad zum HCA-Archiv, das analysiert, geprüft oder entpackt werden soll.")
        SetHeimdallToolTip(btnBrowseArchive, "Archiv auswählen",
                           "Öffnet die Dateiauswahl für ein HCA-Archiv.")
        SetHeimdallToolTip(txtOutputFolder, "Ausgabeordner",
                           "Legt den Ordner fest, in dem entpackte Dateien gespeichert werden.")
        SetHeimdallToolTip(btnBrowseOutput, "Ausgabeordner auswählen",
                           "Öffnet die Ordnerauswahl für das Entpacken.")
        SetHeimdallToolTip(btnExtractSelected, "Ausgewählte Einträge entpacken",
                           "Entpackt nur die in der Archivliste ausgewählten Einträge.")
        SetHeimdallToolTip(btnExtractAll, "Alle Dateien entpacken",
                           "Entpackt alle erkannten Dateien des Archivs in den gewählten Ausgabeordner.")
    End Sub

    ''' <summary>
    ''' Builds a two-line tool tip with a title and a body; missing styles leave the text blocks
    ''' with their default look.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Return

        Dim panel As New StackPanel()

        Dim titleText As New TextBlock() With {
            .Text = title,
            .Style = TryCast(TryFindResource("TooltipTitle"), Style)
        }

        Dim bodyText As New TextBlock() With {
            .Text = text,
            .Style = TryCast(TryFindResource("TooltipText"), Style),
            .Margin = New Thickness(0, 6, 0, 0)
        }

        panel.Children.Add(titleText)
        panel.Children.Add(bodyText)

        element.ToolTip = New ToolTip() With {.Content = panel}
        ' Tool tips also show on disabled controls, so the user can read what a locked button
        ' would do.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' The entry assembly can be Nothing in some hosts, so the executing assembly serves as
    ''' fallback for the version shown in the footer.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Return

        Dim asm = System.Reflection.Assembly.GetEntryAssembly()
        If asm Is Nothing Then
            asm = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim version As System.Version = asm.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing,
                                   "Heimdall",
                                   $"Heimdall V{FormatDisplayVersion(version)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As System.Version) As String
        If version Is Nothing Then
            Return String.Empty
        End If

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
    ''' Locks or unlocks the inputs, then lets UpdateArchiveStartZoneState set the action buttons
    ''' from readiness and the busy flag.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean)
        _isBusy = isBusy

        If txtFile IsNot Nothing Then txtFile.IsEnabled = Not isBusy
        If txtOutputFolder IsNot Nothing Then txtOutputFolder.IsEnabled = Not isBusy
        If rbExtractFlat IsNot Nothing Then rbExtractFlat.IsEnabled = Not isBusy
        If rbExtractStructured IsNot Nothing Then rbExtractStructured.IsEnabled = Not isBusy

        If btnBrowseArchive IsNot Nothing Then btnBrowseArchive.IsEnabled = Not isBusy
        If btnBrowseOutput IsNot Nothing Then btnBrowseOutput.IsEnabled = Not isBusy
        If btnScan IsNot Nothing Then btnScan.IsEnabled = Not isBusy
        If btnValidateArchive IsNot Nothing Then btnValidateArchive.IsEnabled = Not isBusy
        If btnClearLog IsNot Nothing Then btnClearLog.IsEnabled = Not isBusy

        UpdatePasswordModeState()
        ' The readiness update writes its own text into the status line; when an operation ends
        ' the previous text, such as the completion message, is restored.
        Dim keptStatusText As String = If(txtBusyStatus Is Nothing, Nothing, txtBusyStatus.Text)
        UpdateArchiveStartZoneState()
        If Not isBusy AndAlso txtBusyStatus IsNot Nothing Then txtBusyStatus.Text = keptStatusText
    End Sub

    Private Sub SetStatus(text As String)
        _progressDisplay.SetStatus(text)
    End Sub

    Private Sub SetProgressPanelVisible(isVisible As Boolean)
        If bdProgressPanel IsNot Nothing Then
            bdProgressPanel.Visibility = If(isVisible, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Both branches pass the current status text so the helper keeps the message while switching
    ''' bar mode.
    ''' </summary>
    Private Sub SetProgressIndeterminate(isIndeterminate As Boolean)
        If isIndeterminate Then
            SetProgressPanelVisible(True)
            _progressDisplay.SetIndeterminate(txtBusyStatus.Text, Nothing, Nothing)
        Else
            _progressDisplay.SetReset(txtBusyStatus.Text)
        End If
    End Sub

    Private Sub SetProgressValue(current As Integer, total As Integer)
        SetProgressPanelVisible(True)
        _progressDisplay.Update("", "", current, total, txtBusyStatus.Text)
    End Sub
    Private Sub SetProgressCompleted()
        SetProgressPanelVisible(True)
        _progressDisplay.SetCompleted(txtBusyStatus.Text)
    End Sub

    ''' <summary>
    ''' Resets the helper to "Bereit" and hides the progress panel, as done after a failed
    ''' operation.
    ''' </summary>
    Private Sub SetProgressReset()
        _progressDisplay.SetReset("Bereit")
        SetProgressPanelVisible(False)
    End Sub

    ''' <summary>
    ''' Receives every worker report on the UI thread, because the Progress instance is created
    ''' there. A report may carry an error, log lines and a status at once; they are applied in that
    ''' order.
    ''' </summary>
    Private Sub ApplyProgress(info As WorkProgressInfo)
        If info Is Nothing Then Return

        If info.OperationError IsNot Nothing Then
            RegisterOperationError(info.OperationError.CurrentIndex,
                                   info.OperationError.TotalCount,
                                   info.OperationError.SourcePath,
                                   info.OperationError.OutputPath,
                                   info.OperationError.Message)
        End If

        If info.LogLines IsNot Nothing AndAlso info.LogLines.Count > 0 Then
            WriteLogLines(info.LogLines)
            If info.ScrollLog Then
                ScrollLogToEnd()
            End If
        End If

        If Not String.IsNullOrWhiteSpace(info.StatusText) Then
            SetProgressPanelVisible(True)

            ' A total of 0 or 1 is shown as an indeterminate bar rather than a bar that jumps from
            ' empty to full.
            If info.IsIndeterminate OrElse info.Total <= 1 Then
                _progressDisplay.SetIndeterminate(info.StatusText, Nothing, Nothing)
            Else
                _progressDisplay.Update("", "", info.Current, info.Total, info.StatusText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends log lines as their own report; does nothing without lines or without a progress
    ''' target.
    ''' </summary>
    Private Sub ReportLogLines(progress As IProgress(Of WorkProgressInfo),
                               lines As List(Of String),
                               Optional scrollLog As Boolean = True)
        If lines Is Nothing OrElse lines.Count = 0 OrElse progress Is Nothing Then
            Return
        End If

        progress.Report(New WorkProgressInfo With {
            .LogLines = lines,
            .ScrollLog = scrollLog
        })
    End Sub

    ''' <summary>
    ''' Wraps one error for the UI thread, where ApplyProgress passes it to RegisterOperationError.
    ''' </summary>
    Private Sub ReportOperationError(progress As IProgress(Of WorkProgressInfo),
                                     currentIndex As Integer,
                                     totalCount As Integer,
                                     sourcePath As String,
                                     outputPath As String,
                                     message As String)
        If progress Is Nothing Then Return

        progress.Report(New WorkProgressInfo With {
            .OperationError = New OperationErrorInfo With {
                .CurrentIndex = currentIndex,
                .TotalCount = totalCount,
                .SourcePath = If(sourcePath, String.Empty),
                .OutputPath = If(outputPath, String.Empty),
                .Message = If(message, String.Empty)
            }
        })
    End Sub

    Private Sub ReportArchiveEntryLog(progress As IProgress(Of WorkProgressInfo),
                                      currentIndex As Integer,
                                      totalCount As Integer,
                                      outputText As String,
                                      sizeText As String,
                                      kdfText As String,
                                      statusText As String,
                                      Optional addBlankLineBefore As Boolean = False)
        ReportLogLines(progress,
                       OperationLogHelper.BuildEntryLines(currentIndex, totalCount, outputText, sizeText, kdfText, statusText, addBlankLineBefore),
                       True)
    End Sub

    Private Sub ReportArchiveEntryUpdateLog(progress As IProgress(Of WorkProgressInfo),
                                            kdfText As String,
                                            statusText As String,
                                            Optional addBlankLineAfter As Boolean = True)
        ReportLogLines(progress,
                       OperationLogHelper.BuildEntryUpdateLines(kdfText, statusText, addBlankLineAfter),
                       True)
    End Sub

    ''' <summary>
    ''' Display text for an entry: relative path, then file name, then "Archiveintrag" with its
    ''' index when no metadata is known, such as after a scan without key.
    ''' </summary>
    Private Function BuildEntryOutputText(entry As ArchiveEntryScanInfo) As String
        If entry Is Nothing Then Return "-"
        If entry.Metadata IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(entry.Metadata.RelativePath) Then Return entry.Metadata.RelativePath
            If Not String.IsNullOrWhiteSpace(entry.Metadata.FileName) Then Return entry.Metadata.FileName
        End If
        Return $"Archiveintrag {entry.Index}"
    End Function

    Private Function BuildEntrySizeText(entry As ArchiveEntryScanInfo) As String
        If entry Is Nothing OrElse entry.Header Is Nothing Then Return "-"
        Return FormatByteSize(CLng(entry.Header.ContentLength))
    End Function

    ''' <summary>
    ''' Divides by 1024 while a larger unit is left; 1023 gives "1023 Byte", 1536 gives "1.5 KB" and
    ''' 1048576 gives "1 MB", with at most two decimals. Negative counts show "-".
    ''' </summary>
    Private Function FormatByteSize(byteCount As Long) As String
        If byteCount < 0 Then Return "-"

        Dim units() As String = {"Byte", "KB", "MB", "GB", "TB"}
        Dim value As Double = byteCount
        Dim unitIndex As Integer = 0

        While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024
            unitIndex += 1
        End While

        If unitIndex = 0 Then
            Return $"{byteCount} {units(unitIndex)}"
        End If

        Return $"{value:0.##} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' ItemsSource is detached first because WPF does not allow Items.Clear while a source is
    ''' bound.
    ''' </summary>
    Private Sub ClearGrid()
        dgEntries.ItemsSource = Nothing
        dgEntries.Items.Clear()
    End Sub

    ''' <summary>
    ''' Converts the entries into flat string rows for the grid, using "-" where status, message,
    ''' metadata or header are missing. The grid row Index is later used to find entries again when
    ''' extracting the selection.
    ''' </summary>
    Private Sub ShowEntriesInGrid(entries As List(Of ArchiveEntryScanInfo))
        Dim items As New List(Of ArchiveEntryGridItem)()

        For Each itemInfo In entries
            items.Add(New ArchiveEntryGridItem With {
                .Index = itemInfo.Index,
                .Status = SafeText(itemInfo.Status),
                .FileName = If(itemInfo.Metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(itemInfo.Metadata.FileName), itemInfo.Metadata.FileName, "-"),
                .RelativePath = If(itemInfo.Metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(itemInfo.Metadata.RelativePath), itemInfo.Metadata.RelativePath, "-"),
                .TypeFlag = If(itemInfo.Header IsNot Nothing, itemInfo.Header.TypeFlag.ToString(), "-"),
                .ContentLength = If(itemInfo.Header IsNot Nothing, itemInfo.Header.ContentLength.ToString(), "-"),
                .MetadataLength = If(itemInfo.Header IsNot Nothing, itemInfo.Header.MetadataLength.ToString(), "-"),
                .Offset = itemInfo.Offset.ToString(),
                .Message = SafeText(itemInfo.Message)
            })
        Next

        dgEntries.ItemsSource = items
    End Sub

    Private Function SafeText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "-"
        Return value
    End Function

    Private Sub Log(message As String)
        AddLiveLogLine(If(message, String.Empty))
    End Sub

    ''' <summary>
    ''' Adds lines without scrolling after each one; ApplyProgress scrolls once after the whole
    ''' batch.
    ''' </summary>
    Private Sub WriteLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Return

        For Each line In lines
            AddLiveLogLine(If(line, String.Empty), False)
        Next
    End Sub

    ''' <summary>
    ''' Stores the line and, unless the error view is shown, mirrors it into the list box, trimming
    ''' both to MaxLogLines from the front.
    ''' </summary>
    Private Sub AddLiveLogLine(line As String, Optional scrollAfterAdd As Boolean = True)
        Dim safeLine As String = If(line, String.Empty)
        _liveLogLines.Add(safeLine)

        While _liveLogLines.Count > MaxLogLines
            _liveLogLines.RemoveAt(0)
        End While

        If _showErrorsOnly OrElse lstLog Is Nothing Then Return

        lstLog.Items.Add(safeLine)

        While lstLog.Items.Count > MaxLogLines
            lstLog.Items.RemoveAt(0)
        End While

        If scrollAfterAdd Then
            ScrollLogToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing in the error view or with an empty list; the scroll is queued at Background
    ''' priority so it runs after the pending item additions have been processed.
    ''' </summary>
    Private Sub ScrollLogToEnd()
        If _showErrorsOnly OrElse lstLog Is Nothing OrElse lstLog.Items Is Nothing OrElse lstLog.Items.Count = 0 Then Return

        lstLog.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
            New Action(
                Sub()
                    ' The check is repeated because the list may have been cleared between queuing
                    ' and running.
                    If Me.lstLog Is Nothing OrElse Me.lstLog.Items Is Nothing OrElse Me.lstLog.Items.Count = 0 Then Return

                    Dim lastIndex As Integer = Me.lstLog.Items.Count - 1
                    Me.lstLog.ScrollIntoView(Me.lstLog.Items(lastIndex))
                End Sub))
    End Sub

    ''' <summary>
    ''' One recorded failure: entry position and total, where 0 means unknown, plus source, output
    ''' and message text.
    ''' </summary>
    Private NotInheritable Class OperationErrorInfo
        Public Property CurrentIndex As Integer
        Public Property TotalCount As Integer
        Public Property SourcePath As String
        Public Property OutputPath As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' A derived key together with the KDF name, cost parameters and salt it was derived from; the
    ''' cache is searched by these values.
    ''' </summary>
    Private NotInheritable Class ArchiveKdfCacheEntry
        Public Property KdfName As String
        Public Property MemoryKiB As Integer
        Public Property Iterations As Integer
        Public Property Parallelism As Integer
        Public Property Salt As Byte()
        Public Property Key As Byte()

        ''' <summary>
        ''' Matches only direct password Argon2id headers whose KDF name (ignoring case), memory,
        ''' iterations, parallelism and salt bytes are all equal.
        ''' </summary>
        Public Function Matches(header As HeimdallCrypto.HeaderInfo) As Boolean
            If header Is Nothing Then Return False
            If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Return False

            Return String.Equals(KdfName, header.KdfName, StringComparison.OrdinalIgnoreCase) AndAlso
                   MemoryKiB = header.KdfMemoryKiB AndAlso
                   Iterations = header.KdfIterations AndAlso
                   Parallelism = header.KdfParallelism AndAlso
                   ArchiveScannerView.ByteArraysEqual(Salt, header.KdfSalt)
        End Function
    End Class

    ''' <summary>
    ''' One archive entry as found by a scan: its 1-based index, byte offset and envelope length,
    ''' header and metadata if read, and the status and message shown in the grid.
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
    ''' Grid row with every column preformatted as text.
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

    Private Class ScanResult
        Public Property Entries As List(Of ArchiveEntryScanInfo)
        Public Property LogLines As List(Of String)
    End Class

    Private Class WorkerResult
        Public Property Entries As List(Of ArchiveEntryScanInfo)
        Public Property LogLines As List(Of String)
        Public Property SuccessCount As Integer
        Public Property ErrorCount As Integer
    End Class

    ''' <summary>
    ''' One report from a worker; any combination of status and progress values, log lines and an
    ''' error may be set.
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
    ''' Password bytes and optional derived-key cache for one operation; UseLoginKey records the
    ''' password source.
    ''' </summary>
    Private Class ArchiveKeyContext
        Public Property UseLoginKey As Boolean
        Public Property PasswordBytes As Byte()
        Public Property UseFastMode As Boolean
        Public Property KdfCache As List(Of ArchiveKdfCacheEntry)
    End Class

    Private Class KeyResolveResult
        Public Property Key As Byte()
        Public Property KdfStatus As String
    End Class

    Private Class ExtractEntryResult
        Public Property OutputPath As String
        Public Property KdfStatus As String
    End Class

    ''' <summary>
    ''' Scans the archive on a worker thread and lists its entries. A key context is optional here:
    ''' with a usable password entries are also validated to show metadata, otherwise only headers
    ''' are read.
    ''' </summary>
    Private Async Sub BtnScan_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return
        If Not CanScanArchive() Then
            UpdateArchiveStartZoneState()
            Return
        End If

        BeginOperationLog(True)
        ClearGrid()

        ' Archivanalyse läuft in einem sauberen Workerpfad,
        ' damit HeimdallOperationService und SecureZero bei jedem Start wirksam greifen.
        Dim operationToken As IDisposable = Nothing
        Dim keyContext As ArchiveKeyContext = Nothing

        Try
            ' The busy flag is set before the first check that may throw, so every input handler
            ' ignores events from here on; the Finally block always resets it through
            ' SetBusy(False).
            _isBusy = True
            operationToken = WPFLernenUI.Heimdall.Services.HeimdallOperationService.BeginCriticalOperation(WPFLernenUI.Heimdall.Services.HeimdallOperationKind.ArchiveScan)

            Dim archivePath As String = RequireArchivePath()
            keyContext = BuildArchiveKeyContextOrNothing()

            Dim progress As New Progress(Of WorkProgressInfo)(AddressOf ApplyProgress)

            SetBusy(True)
            SetStatus("Archivanalyse wird vorbereitet ...")
            SetProgressIndeterminate(True)

            ' The worker gets local copies of path, key context and progress, so it does not touch
            ' controls from the thread pool.
            Dim workerResult = Await Task.Run(Function()
                                                  Return ScanArchiveEntries(archivePath, keyContext, True, progress)
                                              End Function)

            ShowEntriesInGrid(workerResult.Entries)
            Log("")
            Log($"Archivanalyse abgeschlossen. Erkannte Einträge: {workerResult.Entries.Count}")

            SetStatus($"Archivanalyse abgeschlossen. {workerResult.Entries.Count} Einträge erkannt.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0,
                                   If(txtFile Is Nothing, String.Empty, txtFile.Text),
                                   If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text),
                                   ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            ' Nested Finally blocks make sure the busy state is reset and the operation token is
            ' disposed even if clearing the key context throws.
            Try
                ClearArchiveKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationToken IsNot Nothing Then operationToken.Dispose()
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as scanning, but a key context is required and each entry is fully validated by
    ''' ValidateArchiveWorker.
    ''' </summary>
    Private Async Sub BtnValidateArchive_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return
        If Not CanValidateArchive() Then
            UpdateArchiveStartZoneState()
            Return
        End If

        BeginOperationLog(True)
        ClearGrid()

        ' Archivprüfung und Entpacken verwenden denselben sauberen Speicher- und Fehlerpfad.
        ' Das Passwort bleibt als kurzlebiges Byte-Array, wird gezielt per Key-Derivation beim Zugriff abgeleitet
        ' und anschließend kontrolliert mit SecureZero gelöscht.
        Dim operationToken As IDisposable = Nothing
        Dim keyContext As ArchiveKeyContext = Nothing

        Try
            _isBusy = True
            operationToken = WPFLernenUI.Heimdall.Services.HeimdallOperationService.BeginCriticalOperation(WPFLernenUI.Heimdall.Services.HeimdallOperationKind.ArchiveValidation)

            Dim archivePath As String = RequireArchivePath()
            keyContext = RequireArchiveKeyContext()

            Dim progress As New Progress(Of WorkProgressInfo)(AddressOf ApplyProgress)

            SetBusy(True)
            SetStatus("Archivprüfung wird vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim workerResult = Await Task.Run(Function()
                                                  Return ValidateArchiveWorker(archivePath, keyContext, progress)
                                              End Function)

            ShowEntriesInGrid(workerResult.Entries)

            SetStatus("Archivprüfung abgeschlossen.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0,
                                   If(txtFile Is Nothing, String.Empty, txtFile.Text),
                                   If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text),
                                   ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                ClearArchiveKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationToken IsNot Nothing Then operationToken.Dispose()
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the entries selected in the grid; the live log is kept from earlier operations so
    ''' the scan or validation output stays visible above.
    ''' </summary>
    Private Async Sub BtnExtractSelected_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return
        BeginOperationLog(False)

        ' Das ausgewählte Entpacken nutzt denselben sauberen Workerpfad wie Scan und Prüfung.
        ' Alle sensitiven Puffer werden nach dem Lauf gelöscht.
        Dim operationToken As IDisposable = Nothing
        Dim keyContext As ArchiveKeyContext = Nothing

        Try
            _isBusy = True
            operationToken = WPFLernenUI.Heimdall.Services.HeimdallOperationService.BeginCriticalOperation(WPFLernenUI.Heimdall.Services.HeimdallOperationKind.ArchiveExtraction)

            Dim archivePath As String = RequireArchivePath()
            Dim outputFolder As String = RequireOutputFolder()
            keyContext = RequireArchiveKeyContext()
            Dim structuredMode As Boolean = IsStructuredExtractMode()

            ' Both early returns run the Finally block, which clears the key context and unlocks
            ' the view again.
            If dgEntries.SelectedItems Is Nothing OrElse dgEntries.SelectedItems.Count = 0 Then
                Log("Keine Einträge ausgewählt.")
                ScrollLogToEnd()
                Return
            End If

            Dim selectedIndexes As New List(Of Integer)()

            ' Only grid rows of the expected type contribute their index; other selected objects
            ' are skipped.
            For Each selectedObj In dgEntries.SelectedItems
                Dim selectedItem = TryCast(selectedObj, ArchiveEntryGridItem)
                If selectedItem IsNot Nothing Then
                    selectedIndexes.Add(selectedItem.Index)
                End If
            Next

            If selectedIndexes.Count = 0 Then
                Log("Keine gültigen Einträge ausgewählt.")
                ScrollLogToEnd()
                Return
            End If

            Dim progress As New Progress(Of WorkProgressInfo)(AddressOf ApplyProgress)

            SetBusy(True)
            SetStatus("Ausgewählte Einträge werden zum Entpacken vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim workerResult = Await Task.Run(Function()
                                                  Return ExtractSelectedWorker(archivePath, outputFolder, keyContext, structuredMode, selectedIndexes, progress)
                                              End Function)

            ShowEntriesInGrid(workerResult.Entries)

            SetStatus("Ausgewählte Einträge wurden entpackt.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0,
                                   If(txtFile Is Nothing, String.Empty, txtFile.Text),
                                   If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text),
                                   ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                ClearArchiveKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationToken IsNot Nothing Then operationToken.Dispose()
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Extracts every entry of the archive into the output folder; like the selection variant it
    ''' keeps the existing live log and clears only the error list.
    ''' </summary>
    Private Async Sub BtnExtractAll_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return
        BeginOperationLog(False)

        ' Das komplette Entpacken nutzt denselben sauberen Workerpfad wie Scan und Prüfung.
        ' Der UI-Thread bleibt frei und der sensitive Schlüsselkontext wird nach Fehler oder Abschluss
        ' kontrolliert über SecureZero gelöscht.
        Dim operationToken As IDisposable = Nothing
        Dim keyContext As ArchiveKeyContext = Nothing

        Try
            _isBusy = True
            operationToken = WPFLernenUI.Heimdall.Services.HeimdallOperationService.BeginCriticalOperation(WPFLernenUI.Heimdall.Services.HeimdallOperationKind.ArchiveExtraction)

            Dim archivePath As String = RequireArchivePath()
            Dim outputFolder As String = RequireOutputFolder()
            keyContext = RequireArchiveKeyContext()
            Dim structuredMode As Boolean = IsStructuredExtractMode()

            Dim progress As New Progress(Of WorkProgressInfo)(AddressOf ApplyProgress)

            SetBusy(True)
            SetStatus("Entpacken wird vorbereitet ...")
            SetProgressIndeterminate(True)

            Dim workerResult = Await Task.Run(Function()
                                                  Return ExtractAllWorker(archivePath, outputFolder, keyContext, structuredMode, progress)
                                              End Function)

            ShowEntriesInGrid(workerResult.Entries)

            SetStatus("Entpacken abgeschlossen.")
            SetProgressCompleted()
            ScrollLogToEnd()
        Catch ex As Exception
            Log("FATAL: " & ex.Message)
            RegisterOperationError(0, 0,
                                   If(txtFile Is Nothing, String.Empty, txtFile.Text),
                                   If(txtOutputFolder Is Nothing, String.Empty, txtOutputFolder.Text),
                                   ex.Message)
            SetStatus("Fehler")
            SetProgressReset()
            ScrollLogToEnd()
        Finally
            Try
                ClearArchiveKeyContext(keyContext)
            Finally
                Try
                    SetBusy(False)
                Finally
                    If operationToken IsNot Nothing Then operationToken.Dispose()
                End Try
            End Try
        End Try
    End Sub
End Class
