' Implements a WPF view that browses folders for HCF files and HCA archives and reads each file's
' protected information with either the profile's default file password or a manually entered one.
' NavigateAsync loads a folder listing on a worker thread, and ReadItemsAsync reads items one
' after another through a single FileInformationReadSession. Both share the _busy flag, the
' current _cancellation source and the _directory/_archive state, so only one operation runs at a
' time and UpdateUi derives every button state from those fields. A 600 ms timer starts automatic
' reads after a folder or credential change. Unloading the view, ending the session or changing
' credentials cancels the running work and clears the information already read.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Services

Public Class FileBrowserView

    ''' <summary>
    ''' Set by OpenContextHelp so focus can return to the button that opened the help when the
    ''' slider closes; TryCast leaves it Nothing when the sender is not a Button, and then focus is
    ''' not moved.
    ''' </summary>
    Private _lastHelpButton As Button

    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        FileBrowserHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub BrowseHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "FileBrowser/AnzeigeUndLesen.json")
    End Sub

    Private Sub KeyPasswordHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "FileBrowser/SchluesselUndPasswort.json")
    End Sub

    Private Sub InformationHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "FileBrowser/Dateiinformationen.json")
    End Sub

    Private Sub FileBrowserHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then _lastHelpButton.Focus()
    End Sub

    ''' <summary>
    ''' Stays False until the constructor has finished, so handlers raised by InitializeComponent
    ''' (such as radio button or checkbox changes) return early instead of touching controls that
    ''' are not ready yet.
    ''' </summary>
    Private _ready As Boolean

    ''' <summary>
    ''' True between Loaded and Unloaded; async continuations check it after each await so they stop
    ''' updating a view that has been unloaded.
    ''' </summary>
    Private _active As Boolean

    ''' <summary>
    ''' Allows only one navigation or read at a time. NavigateAsync and ReadItemsAsync set it and
    ''' clear it in Finally, and most handlers and UpdateUi test it.
    ''' </summary>
    Private _busy As Boolean

    Private _sessionHandlerRegistered As Boolean

    ''' <summary>
    ''' Token source of the running operation. Its owner clears this field in Finally only when it
    ''' still holds the same instance, so a newer operation's source is never overwritten.
    ''' </summary>
    Private _cancellation As CancellationTokenSource

    Private _directory As FileBrowserDirectory

    ''' <summary>
    ''' When not Nothing, the grid shows the entry list of this archive instead of the folder's
    ''' files; unlocking and automatic reading apply only to the folder view.
    ''' </summary>
    Private _archive As FileBrowserItem

    ''' <summary>
    ''' Previous folder paths for Back. A path is pushed only by navigations with remember = True
    ''' that lead to a different folder.
    ''' </summary>
    Private ReadOnly _history As New Stack(Of String)()

    ''' <summary>
    ''' Debounces automatic reading: each QueueAutoRead restarts the 600 ms wait, so quick changes
    ''' in a row start a single read.
    ''' </summary>
    Private ReadOnly _autoReadTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(600)}

    ''' <summary>
    ''' Set by QueueAutoRead when every condition for an automatic read holds, and consumed by the
    ''' timer tick. If it is set while a read runs, ReadItemsAsync queues again when it finishes.
    ''' </summary>
    Private _autoReadPending As Boolean

    ''' <summary>
    ''' True only during a read started by the timer, so switching automatic display off cancels
    ''' that read but not a read started by the user.
    ''' </summary>
    Private _readingAutomatically As Boolean


    Public Sub New()
        InitializeComponent()
        AddHandler _autoReadTimer.Tick, AddressOf AutoReadTimer_Tick
        _ready = True
        UpdateUi()
    End Sub


    Private Sub View_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _active = True

        ' Loaded can fire again after Unloaded, so the flag keeps the SessionEnding handler from
        ' being attached twice.
        If _sessionHandlerRegistered = False Then
            AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
            _sessionHandlerRegistered = True
        End If

        CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginKey, rbUseManualPassword)

        Try
            ' Only the drive root names are listed. On an IOException the combo box stays empty,
            ' and choosing a folder still works.
            cmbDrives.ItemsSource = DriveInfo.GetDrives().Select(Function(drive) drive.Name).ToList()
        Catch ex As IOException
            txtStatus.Text = "Laufwerke konnten nicht aufgelistet werden. Einen Ordner kannst du weiterhin direkt wählen."
        End Try

        UpdateUi()
        ' On the first load no folder is open yet, so this queues nothing; after a reload it
        ' resumes reading the folder that is still open.
        QueueAutoRead()
    End Sub

    Private Sub View_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        _active = False
        StopAutoRead()

        If _sessionHandlerRegistered = True Then
            RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnding
            _sessionHandlerRegistered = False
        End If

        ' Cancels running work and clears the password and the information already read, so
        ' nothing read stays in a view that is hidden.
        CancelCurrentOperation()
        txtPassword.Clear()
        ForgetInformation()
    End Sub


    Private Sub SessionEnding(reason As SessionEndReason)
        ' Invoke runs the cleanup on the UI thread and blocks the caller until it finishes, so the
        ' controls are cleared before session ending continues.
        Dispatcher.Invoke(Sub()
                              CancelCurrentOperation()
                              txtPassword.Clear()
                              ForgetInformation()
                              StopAutoRead()
                              txtStatus.Text = "Profil geschlossen. Entschlüsselte Informationen wurden aus der Anzeige entfernt."
                          End Sub)
    End Sub


    ''' <summary>
    ''' Information read with the previous credential is discarded, because the new credential may
    ''' not be the one it was read with.
    ''' </summary>
    Private Sub CredentialChanged(sender As Object, e As RoutedEventArgs)
        If _ready = False Then Return
        CancelCurrentOperation()
        ForgetInformation()
        UpdateUi()
        QueueAutoRead()
    End Sub


    Private Sub StopAutoRead()
        _autoReadTimer.Stop()
        _autoReadPending = False
    End Sub


    ''' <summary>
    ''' Reads the field once into a local. Cancel only signals the token; the operation that owns
    ''' the source disposes it in its Finally, and a source that is already disposed is ignored.
    ''' </summary>
    Private Sub CancelCurrentOperation()
        Dim currentCancellation As CancellationTokenSource = _cancellation
        If currentCancellation Is Nothing Then Return

        Try
            If currentCancellation.IsCancellationRequested = False Then
                currentCancellation.Cancel()
            End If
        Catch ex As ObjectDisposedException
            Return
        End Try
    End Sub

    Private Sub AutoDisplayChanged(sender As Object, e As RoutedEventArgs)
        If _ready = False Then Return

        If chkAutoDisplay.IsChecked.GetValueOrDefault(False) Then
            QueueAutoRead()
            ' Automatic reading will not start while the credentials are unusable, so the reason
            ' is shown instead.
            If CredentialProblem().Length > 0 Then txtStatus.Text = CredentialProblem()
            Return
        End If

        StopAutoRead()
        ' Only a read that was started automatically is cancelled; a read started by the user
        ' keeps running.
        If _readingAutomatically Then CancelCurrentOperation()
        txtStatus.Text = "Automatische Anzeige ausgeschaltet. Lesen startet per Button oder Doppelklick."
    End Sub


    Private Sub QueueAutoRead()
        _autoReadTimer.Stop()
        ' Example: with an archive open, or with the profile mode selected but nobody logged in,
        ' the flag becomes False and the timer stays stopped.
        _autoReadPending = _ready AndAlso
                          _active AndAlso
                          chkAutoDisplay.IsChecked.GetValueOrDefault(False) AndAlso
                          _directory IsNot Nothing AndAlso
                          _archive Is Nothing AndAlso
                          CredentialProblem().Length = 0
        ' While busy the timer is not started, but the pending flag stays set so ReadItemsAsync
        ' can queue again when it finishes.
        If _autoReadPending AndAlso _busy = False Then
            _autoReadTimer.Start()
        End If
    End Sub


    ''' <summary>
    ''' Returns every file to its unread state. Status "Nicht gelesen" is the value the timer tick
    ''' filters on, so these files become eligible for automatic reading again.
    ''' </summary>
    Private Sub ForgetInformation()
        _archive = Nothing
        If _directory IsNot Nothing Then
            For Each item In _directory.Files
                item.Information = Nothing
                item.DisplayName = item.PhysicalName
                item.Status = "Nicht gelesen"
                item.Message = Nothing
            Next
            ShowDirectory()
            Return
        End If

        dgFiles.ItemsSource = Nothing
        itemsDetails.ItemsSource = Nothing
        txtDetailStatus.Text = "Wähle eine Datei oder einen Archiveintrag."
    End Sub


    ''' <summary>
    ''' Returns an empty string when the chosen credential can be used, otherwise the message to
    ''' show. Callers only test its Length.
    ''' </summary>
    Private Function CredentialProblem() As String
        If rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            If SessionManager.IsLoggedIn = False Then Return "Bitte ein Profil anmelden oder das Passwort manuell eingeben."
            If SessionManager.HasDefaultFilePassword() = False Then Return "Im Profil ist kein Standard-Dateipasswort gespeichert."
        ElseIf String.IsNullOrWhiteSpace(txtPassword.Password) Then
            Return "Bitte ein Passwort eingeben oder das Profil verwenden."
        End If

        Return String.Empty
    End Function


    ''' <summary>
    ''' Throws with the CredentialProblem text when the credentials are unusable. The caller owns
    ''' the returned array and has to zero it; ReadItemsAsync does this right after creating the
    ''' session and again in Finally.
    ''' </summary>
    Private Function GetPasswordBytes() As Byte()
        Dim problem = CredentialProblem()
        If problem.Length > 0 Then Throw New InvalidOperationException(problem)

        If rbUseLoginKey.IsChecked.GetValueOrDefault(False) Then
            Dim defaultPasswordBytes As Byte() = SessionManager.GetDefaultFilePasswordBytes()
            ' An empty profile password is zeroed before the exception, so the array is not left
            ' behind with its contents.
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                HeimdallCrypto.SecureZero(defaultPasswordBytes)
                Throw New InvalidOperationException("Das Profil-Standardpasswort ist nicht verfügbar.")
            End If
            Return defaultPasswordBytes
        End If

        ' Each call creates a new UTF-8 array from the PasswordBox text.
        Return System.Text.Encoding.UTF8.GetBytes(txtPassword.Password)
    End Function


    Private Sub UpdateUi()
        If _ready = False Then Return

        CredentialUiHelper.UpdatePasswordState(rbUseLoginKey, rbUseManualPassword, txtPassword, txtPasswordLabel)

        ' While busy, navigation, folder and credential panels are disabled, so no second
        ' operation or credential change can start.
        panelNavigation.IsEnabled = _busy = False
        panelFolders.IsEnabled = _busy = False
        panelCredentials.IsEnabled = _busy = False
        btnCancel.Visibility = If(_busy, Visibility.Visible, Visibility.Collapsed)
        prgBusy.Visibility = If(_busy, Visibility.Visible, Visibility.Collapsed)
        ' Back is enabled either to leave an archive view or when history exists.
        btnBack.IsEnabled = _busy = False AndAlso (_archive IsNot Nothing OrElse _history.Count > 0)
        ' In an archive view Up returns to the folder; otherwise it needs a parent folder, and
        ' GetParent returns Nothing for a drive root.
        btnUp.IsEnabled = _busy = False AndAlso _directory IsNot Nothing AndAlso (_archive IsNot Nothing OrElse Directory.GetParent(_directory.FullPath) IsNot Nothing)
        btnRefresh.IsEnabled = _busy = False AndAlso _directory IsNot Nothing

        Dim selected As FileBrowserItem = TryCast(dgFiles.SelectedItem, FileBrowserItem)
        Dim hasCredentials = CredentialProblem().Length = 0
        btnUnlockNames.IsEnabled = _busy = False AndAlso
                                   hasCredentials AndAlso
                                   _archive Is Nothing AndAlso
                                   _directory IsNot Nothing AndAlso
                                   _directory.Files.Count > 0
        btnUnlockNames.ToolTip = If(hasCredentials,
                                    "Liest die geschützten Informationen der Dateien im aktuellen Ordner.",
                                    CredentialProblem())
        ' Example: an archive file with no Entry gets "Archiv öffnen", while a plain file or an
        ' archive entry gets "Informationen anzeigen".
        btnOpen.Content = If(selected IsNot Nothing AndAlso selected.IsArchive AndAlso selected.Entry Is Nothing,
                             "Archiv öffnen",
                             "Informationen anzeigen")
        ' Enabled when there is something to show (an entry or information already read) or when
        ' credentials are available to read it.
        btnOpen.IsEnabled = _busy = False AndAlso selected IsNot Nothing AndAlso (selected.Entry IsNot Nothing OrElse selected.Information IsNot Nothing OrElse hasCredentials)
    End Sub


    Private Sub ShowDirectory()
        If _directory Is Nothing Then Return

        txtFolder.Text = _directory.FullPath
        lstFolders.ItemsSource = _directory.Folders
        txtListTitle.Text = "Dateien durchsuchen"
        txtListHint.Text = "Doppelklick öffnet ein Archiv oder liest die Informationen einer Datei."

        ' Setting Nothing first makes the grid load the collection again even when the same
        ' instance is assigned a second time.
        dgFiles.ItemsSource = Nothing
        dgFiles.ItemsSource = _directory.Files
        txtEmpty.Text = "Keine HCF-Dateien oder HCA-Archive in diesem Ordner."
        txtEmpty.Visibility = If(_directory.Files.Count = 0, Visibility.Visible, Visibility.Collapsed)

        txtStatus.Text = $"{_directory.Folders.Count} Unterordner · {_directory.Files.Count} Heimdall-Dateien"
        ' Example: 3 folders, 5 files and 2 skipped entries show "3 Unterordner · 5
        ' Heimdall-Dateien · 2 Einträge nicht zugänglich".
        If _directory.SkippedCount > 0 Then txtStatus.Text &= $" · {_directory.SkippedCount} Einträge nicht zugänglich"

        ShowSelection()
        UpdateUi()
    End Sub


    Private Sub ShowArchive(archive As FileBrowserItem)
        ' Only an archive whose information has been read can be listed; otherwise the call does
        ' nothing.
        If archive.Information Is Nothing Then Return

        _archive = archive
        txtListTitle.Text = "Archiv: " & archive.DisplayName
        txtListHint.Text = "Archiv-Inhaltsliste · Zurück führt wieder zum Ordner."

        dgFiles.ItemsSource = FileBrowserReader.BuildArchiveItems(archive)
        txtEmpty.Text = "Keine Archiveinträge gefunden."
        txtEmpty.Visibility = If(archive.Information.Entries.Count = 0, Visibility.Visible, Visibility.Collapsed)
        txtStatus.Text = FileBrowserReader.ArchiveSummary(archive.Information)

        ' Selecting the first entry fills the details pane right away.
        If archive.Information.Entries.Count > 0 Then dgFiles.SelectedIndex = 0
        ShowSelection()
        UpdateUi()
    End Sub


    ''' <summary>
    ''' Walks up from the clicked element, using the visual parent for Visual and Visual3D nodes and
    ''' the logical parent for other nodes such as text content elements. Returns Nothing if no
    ''' ancestor of type T exists, which lets double-click handlers ignore clicks outside rows and
    ''' list items.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(node As DependencyObject) As T
        While node IsNot Nothing
            If TypeOf node Is T Then Return DirectCast(node, T)
            If TypeOf node Is Visual OrElse TypeOf node Is Visual3D Then
                node = VisualTreeHelper.GetParent(node)
            Else
                node = LogicalTreeHelper.GetParent(node)
            End If
        End While
        Return Nothing
    End Function


    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        StopAutoRead()
        CancelCurrentOperation()
        ' Cancellation is checked only between steps, so a key derivation that has already started
        ' finishes first; the status says so.
        txtStatus.Text = "Abbruch angefordert. Eine laufende Schlüsselableitung wird noch beendet."
    End Sub


    Private Sub FileSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _ready Then
            ShowSelection()
            UpdateUi()
        End If
    End Sub


    Private Sub ShowSelection()
        Dim selected As FileBrowserItem = TryCast(dgFiles.SelectedItem, FileBrowserItem)
        itemsDetails.ItemsSource = Nothing
        If selected Is Nothing Then
            txtDetailStatus.Text = "Wähle eine Datei oder einen Archiveintrag."
            Return
        End If

        itemsDetails.ItemsSource = FileBrowserReader.BuildDetails(selected)
        ' Falls back to a generic text when the item has no message.
        txtDetailStatus.Text = If(selected.Message, "Die geschützten Informationen wurden noch nicht gelesen.")
    End Sub


    Private Async Sub AutoReadTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first makes each queued request fire once. The conditions are checked again
        ' because the state can change during the 600 ms wait.
        _autoReadTimer.Stop()
        If _autoReadPending = False OrElse _busy Then Return

        _autoReadPending = False
        If _active = False OrElse
           chkAutoDisplay.IsChecked.GetValueOrDefault(False) = False OrElse
           _directory Is Nothing OrElse
           _archive IsNot Nothing OrElse
           CredentialProblem().Length > 0 Then Return

        ' Only items with status "Nicht gelesen" are taken, so files marked "Nicht lesbar" are not
        ' retried on every tick.
        Dim unreadItems As List(Of FileBrowserItem) = _directory.Files.Where(Function(item) item.Information Is Nothing AndAlso item.Status = "Nicht gelesen").ToList()
        If unreadItems.Count = 0 Then Return

        _readingAutomatically = True
        Try
            Await ReadItemsAsync(unreadItems, Nothing)
        Finally
            _readingAutomatically = False
        End Try
    End Sub


    Private Async Sub ChooseFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFolderDialog With {.Title = "Ordner durchsuchen"}
        If dialog.ShowDialog() = True Then
            Await NavigateAsync(dialog.FolderName, True)
        End If
    End Sub


    Private Async Sub FolderPath_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter Then Return
        e.Handled = True
        Await NavigateAsync(txtFolder.Text.Trim(), True)
    End Sub


    Private Async Sub Drive_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Ignores selection changes before the view is ready, after it is unloaded, and while
        ' busy.
        If _ready = False OrElse _active = False OrElse _busy OrElse cmbDrives.SelectedItem Is Nothing Then Return
        Await NavigateAsync(CStr(cmbDrives.SelectedItem), True)
    End Sub


    Private Async Sub Folder_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        If FindAncestor(Of ListBoxItem)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then Return
        Await OpenFolderSelectionAsync()
    End Sub


    Private Async Sub Folder_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter Then Return
        e.Handled = True
        Await OpenFolderSelectionAsync()
    End Sub


    Private Async Function OpenFolderSelectionAsync() As Task
        Dim selectedFolder As FileBrowserFolder = TryCast(lstFolders.SelectedItem, FileBrowserFolder)
        If selectedFolder Is Nothing Then Return
        Await NavigateAsync(selectedFolder.FullPath, True)
    End Function


    Private Async Sub Back_Click(sender As Object, e As RoutedEventArgs)
        If _busy Then Return

        ' Leaving an archive view returns to its folder without touching the history.
        If _archive IsNot Nothing Then
            _archive = Nothing
            ShowDirectory()
            QueueAutoRead()
            Return
        End If

        If _history.Count <= 0 Then Return

        ' Peek, then Pop only after a successful navigation, so a folder that fails to open stays
        ' in the history for another try. remember = False keeps Back from pushing the current
        ' folder.
        Dim previousFolder As String = _history.Peek()
        If Await NavigateAsync(previousFolder, False) Then _history.Pop()
        UpdateUi()
    End Sub


    Private Async Sub Up_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse _directory Is Nothing Then Return

        If _archive IsNot Nothing Then
            _archive = Nothing
            ShowDirectory()
            QueueAutoRead()
            Return
        End If

        Dim parentFolder As DirectoryInfo = Directory.GetParent(_directory.FullPath)
        If parentFolder Is Nothing Then Return
        Await NavigateAsync(parentFolder.FullName, True)
    End Sub


    Private Async Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse _directory Is Nothing Then Return

        ' Refreshing an archive discards its information, reads that archive again and reopens it
        ' once the read succeeds.
        If _archive IsNot Nothing Then
            Dim currentArchive As FileBrowserItem = _archive
            currentArchive.Information = Nothing
            _archive = Nothing
            ShowDirectory()
            Await ReadItemsAsync(New List(Of FileBrowserItem) From {currentArchive}, currentArchive)
            Return
        End If

        Await NavigateAsync(_directory.FullPath, False)
    End Sub


    ''' <summary>
    ''' Returns True only when the listing was replaced. The folder is read on a worker thread;
    ''' cancellation and _active are checked after the await before any field changes.
    ''' </summary>
    Private Async Function NavigateAsync(folder As String, remember As Boolean) As Task(Of Boolean)
        If _busy OrElse String.IsNullOrWhiteSpace(folder) Then Return False

        StopAutoRead()
        Dim navigated As Boolean = False
        Dim cancellation As New CancellationTokenSource()
        _cancellation = cancellation
        _busy = True
        UpdateUi()
        txtStatus.Text = "Ordner wird gelesen …"

        Try
            Dim directoryContent As FileBrowserDirectory = Await Task.Run(Function() FileBrowserReader.ReadDirectory(folder, cancellation.Token))
            cancellation.Token.ThrowIfCancellationRequested()
            ' Returning inside Try still runs Finally, so _busy is reset and the token source is
            ' disposed.
            If _active = False Then Return False

            ' The comparison ignores case, so opening the current folder again with different
            ' casing adds no history entry.
            If remember AndAlso _directory IsNot Nothing AndAlso Not String.Equals(_directory.FullPath, directoryContent.FullPath, StringComparison.OrdinalIgnoreCase) Then
                _history.Push(_directory.FullPath)
            End If

            _directory = directoryContent
            _archive = Nothing
            ShowDirectory()
            navigated = True
            Return True
        Catch ex As OperationCanceledException
            txtStatus.Text = "Ordnerwechsel abgebrochen."
        Catch ex As Exception
            txtStatus.Text = "Ordner konnte nicht geöffnet werden: " & ex.Message
        Finally
            If ReferenceEquals(_cancellation, cancellation) Then _cancellation = Nothing
            _busy = False
            cancellation.Dispose()
            UpdateUi()
            ' Only a successful navigation brings new unread files, so only then is an automatic
            ' read queued.
            If navigated Then QueueAutoRead()
        End Try

        Return False
    End Function


    Private Async Sub UnlockNames_Click(sender As Object, e As RoutedEventArgs)
        If _directory Is Nothing OrElse _archive IsNot Nothing Then Return
        ' ToList takes a snapshot of the folder's files for the read loop.
        Await ReadItemsAsync(_directory.Files.ToList(), Nothing)
    End Sub


    Private Async Sub OpenSelected_Click(sender As Object, e As RoutedEventArgs)
        Await OpenSelectionAsync()
    End Sub


    Private Async Sub File_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        If FindAncestor(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then Return
        Await OpenSelectionAsync()
    End Sub


    Private Async Sub File_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter Then Return
        e.Handled = True
        Await OpenSelectionAsync()
    End Sub


    Private Async Function OpenSelectionAsync() As Task
        If _busy Then Return

        Dim selected As FileBrowserItem = TryCast(dgFiles.SelectedItem, FileBrowserItem)
        If selected Is Nothing Then Return

        ' Archive entries already carry their data, so only their details are shown. A file with
        ' information is either opened as an archive or shown; a file without information is read
        ' first, and an archive is opened after the read.
        If selected.Entry IsNot Nothing Then
            ShowSelection()
            Return
        End If

        If selected.Information IsNot Nothing Then
            If selected.IsArchive Then
                ShowArchive(selected)
                Return
            End If
            ShowSelection()
            Return
        End If

        Await ReadItemsAsync(New List(Of FileBrowserItem) From {selected}, If(selected.IsArchive, selected, Nothing))
    End Function


    ''' <summary>
    ''' Reads the items in order with one session built from the password bytes. The bytes are
    ''' zeroed as soon as the session exists. A failure on one item is recorded on that item and the
    ''' loop continues, while cancellation ends the whole loop.
    ''' </summary>
    Private Async Function ReadItemsAsync(items As List(Of FileBrowserItem), openArchive As FileBrowserItem) As Task
        If _busy Then Return

        StopAutoRead()
        Dim passwordBytes As Byte() = Nothing
        Dim session As FileInformationReadSession = Nothing
        Dim operation As IDisposable = Nothing
        Dim cancellation As New CancellationTokenSource()
        _cancellation = cancellation
        _busy = True
        Dim processed As Integer = 0

        Try
            ' The critical-operation handle is held for the whole read and released last in the
            ' nested Finally.
            operation = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.FileInformationRead)
            UpdateUi()
            passwordBytes = GetPasswordBytes()
            session = New FileInformationReadSession(passwordBytes)
            HeimdallCrypto.SecureZero(passwordBytes)

            For Each item In items
                cancellation.Token.ThrowIfCancellationRequested()

                ' Items that were already read are skipped but still counted. Example: with items
                ' 1–2 already read, the third shows "Lese 3 von 4", and the end shows "4 Dateien
                ' bearbeitet".
                If item.Information Is Nothing Then
                    txtStatus.Text = String.Format("Lese {0} von {1}: {2} …", processed + 1, items.Count, item.PhysicalName)

                    Try
                        Dim information As FileInformationResult = Await Task.Run(Function() session.Read(item.PhysicalPath, cancellation.Token, Nothing))
                        cancellation.Token.ThrowIfCancellationRequested()
                        ' Returning here still runs the Finally blocks, which dispose the session
                        ' and zero the password.
                        If _active = False Then Return
                        FileBrowserReader.ApplyInformation(item, information)
                    Catch ex As OperationCanceledException
                        ' Cancellation is rethrown so the outer handler ends the whole loop
                        ' instead of marking this item unreadable.
                        Throw
                    Catch ex As Exception
                        item.Status = "Nicht lesbar"
                        item.Message = ex.Message
                    End Try

                    ' Refreshes the grid so the item's new values are displayed.
                    dgFiles.Items.Refresh()
                    ShowSelection()
                End If

                processed += 1
            Next

            ' The archive is opened only if its read produced information; otherwise the summary
            ' count is shown.
            If openArchive IsNot Nothing AndAlso openArchive.Information IsNot Nothing Then
                ShowArchive(openArchive)
            Else
                txtStatus.Text = String.Format("{0} Dateien bearbeitet. Dateiinhalt nicht vollständig geprüft.", processed)
            End If
        Catch ex As OperationCanceledException
            txtStatus.Text = "Lesen abgebrochen."
        Catch ex As Exception
            txtStatus.Text = "Informationen konnten nicht gelesen werden: " & ex.Message
        Finally
            ' The nested Finally blocks make sure the password is zeroed even if Dispose throws,
            ' and that the busy state is restored and the operation released even if earlier
            ' cleanup throws.
            Try
                Try
                    session?.Dispose()
                Finally
                    HeimdallCrypto.SecureZero(passwordBytes)
                End Try
            Finally
                Try
                    If ReferenceEquals(_cancellation, cancellation) Then _cancellation = Nothing
                    _busy = False
                    cancellation.Dispose()
                    UpdateUi()
                    ' An automatic read requested during this read is queued again now that _busy
                    ' is False.
                    If _autoReadPending Then QueueAutoRead()
                Finally
                    If operation IsNot Nothing Then operation.Dispose()
                End Try
            End Try
        End Try
    End Function
End Class
