' A WPF user control that lets the user pick a file with one of two accepted extensions, choose
' between the signed-in profile's default file password and a typed one, and list per-entry
' information read from that file on a background task. UpdateUiState recomputes enablement from
' _isBusy and GetMissingReason after every input change. Read_Click validates, obtains password
' bytes, runs FileInformationReader.Read through Task.Run with a cancellation source and progress
' reporter, then fills the entry grid. Selecting a grid row shows that entry's details. Session
' end, unloading and path changes all clear displayed results.
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Services

Partial Public Class FileInformationView
    Inherits UserControl

    ''' <summary>
    ''' Stays False until InitializeComponent has finished, so change handlers raised while the XAML
    ''' is being built return without touching controls.
    ''' </summary>
    Private _isReady As Boolean
    ''' <summary>
    ''' Remembered so focus can go back to the help button that opened the slider; Nothing when the
    ''' sender was not a Button.
    ''' </summary>
    Private _lastHelpButton As Button

    Private Sub OpenContextHelp(
            sender As Object,
            relativeJsonPath As String)

        _lastHelpButton = TryCast(sender, Button)
        FileInformationHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub EntriesHelp_Click(
            sender As Object,
            e As RoutedEventArgs)

        OpenContextHelp(
            sender,
            "FileInformation/LesenUndPruefen.json")
    End Sub

    Private Sub KeyPasswordHelp_Click(
            sender As Object,
            e As RoutedEventArgs)

        OpenContextHelp(
            sender,
            "FileInformation/SchluesselUndPasswort.json")
    End Sub

    Private Sub InformationHelp_Click(
            sender As Object,
            e As RoutedEventArgs)

        OpenContextHelp(
            sender,
            "FileInformation/Dateiinformationen.json")
    End Sub

    Private Sub FileInformationHelpSlider_Closed(
        sender As Object,
        e As EventArgs)

        ' Does nothing when no help button has been pressed yet.
        _lastHelpButton?.Focus()
    End Sub

    Private _isBusy As Boolean
    ''' <summary>
    ''' Loaded can fire more than once for the same control, so this flag keeps the static
    ''' SessionEnding event from getting duplicate subscriptions.
    ''' </summary>
    Private _sessionHandlerRegistered As Boolean
    ''' <summary>
    ''' Holds the source for the read in progress; the progress callback compares against it to drop
    ''' reports from a read that has already ended.
    ''' </summary>
    Private _readCancellation As CancellationTokenSource

    Public Sub New()
        InitializeComponent()
        _isReady = True
        UpdateUiState()
    End Sub

    Private Sub View_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not _sessionHandlerRegistered Then
            AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
            _sessionHandlerRegistered = True
        End If
        CredentialUiHelper.ApplyDefaultCredentialMode(rbUseLoginKey, rbUseManualPassword)
        Dim version = GetType(FileInformationView).Assembly.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing, "Heimdall", $"Heimdall V{version.Major}.{version.Minor}.{version.Build}")
        UpdateUiState()
    End Sub

    Private Sub View_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If _sessionHandlerRegistered Then
            ' Removal matters because the static event would otherwise keep this view reachable
            ' and keep clearing it after it is gone.
            RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnding
            _sessionHandlerRegistered = False
        End If
        CancelAndClear()
    End Sub

    Private Sub SessionEnding(reason As SessionEndReason)
        ' The event may be raised off the UI thread; Invoke runs the clear synchronously on the
        ' dispatcher before this handler returns.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(New Action(AddressOf CancelAndClear))
            Return
        End If
        CancelAndClear()
    End Sub

    Private Sub CancelAndClear()
        ' Only requests cancellation; Read_Click's Finally still resets the busy state and
        ' disposes the source.
        _readCancellation?.Cancel()
        txtPassword.Clear()
        ClearInformation()
        txtStatus.Text = "Informationen geschlossen."
    End Sub

    Private Sub ClearInformation()
        dgEntries.ItemsSource = Nothing
        itemsInformation.ItemsSource = Nothing
        txtEntrySummary.Text = "Öffne eine HCF-Datei oder ein HCA-Archiv."
        txtEntryStatus.Text = "Noch keine Informationen geladen."
    End Sub

    Private Sub InputChanged(sender As Object, e As RoutedEventArgs)
        UpdateUiState()
    End Sub

    Private Sub FilePathChanged(sender As Object, e As TextChangedEventArgs)
        If _isReady Then
            ClearInformation()
            txtStatus.Text = "Bereit."
            UpdateUiState()
        End If
    End Sub

    Private Sub BrowseFile_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Title = "Dateiinformationen anzeigen",
            .Filter = "Heimdall-Dateien und Archive (*.hcf;*.hca)|*.hcf;*.hca",
            .CheckFileExists = True,
            .Multiselect = False
        }
        ' ShowDialog returns a nullable Boolean, and both Nothing and False leave the path
        ' unchanged. Setting txtFile.Text raises FilePathChanged, which clears old results.
        If dialog.ShowDialog() Then
            txtFile.Text = dialog.FileName
        End If
    End Sub

    Private Sub UpdateUiState()
        If Not _isReady Then
            Return
        End If
        CredentialUiHelper.UpdatePasswordState(
            rbUseLoginKey,
            rbUseManualPassword,
            txtPassword,
            txtPasswordLabel)
        panelInputs.IsEnabled = Not _isBusy
        btnCancel.Visibility = If(_isBusy, Visibility.Visible, Visibility.Collapsed)
        prgReading.Visibility = If(_isBusy, Visibility.Visible, Visibility.Collapsed)
        Dim reason = GetMissingReason()
        btnRead.IsEnabled = Not _isBusy AndAlso reason.Length = 0
        txtStartStatus.Text = If(_isBusy, "Informationen werden gelesen …", If(reason.Length = 0, "Bereit zum Lesen.", reason))
        ' The zone style follows btnRead.IsEnabled, so the ready look appears only when the button
        ' can actually be pressed.
        bdStartZone.Style = TryCast(FindResource(If(btnRead.IsEnabled, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
    End Sub

    ''' <summary>
    ''' Checks run in order, and the first failure's message is returned. An empty string means
    ''' ready. For example, an existing "notes.txt" gets the extension message before existence is
    ''' checked. The extension comparison ignores case, so ".HCA" passes.
    ''' </summary>
    Private Function GetMissingReason() As String
        If String.IsNullOrWhiteSpace(txtFile.Text) Then
            Return "Bitte eine Datei auswählen."
        End If
        Dim extension = Path.GetExtension(txtFile.Text.Trim())
        If Not String.Equals(extension, ".hcf", StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(extension, ".hca", StringComparison.OrdinalIgnoreCase) Then
            Return "Bitte eine HCF-Datei oder ein HCA-Archiv auswählen."
        End If
        If Not File.Exists(txtFile.Text.Trim()) Then
            Return "Die gewählte Datei wurde nicht gefunden."
        End If
        ' IsChecked is nullable, so "= True" treats an undetermined state as manual mode.
        If rbUseLoginKey.IsChecked = True Then
            If Not SessionManager.IsLoggedIn Then
                Return "Bitte ein Profil anmelden oder das Passwort manuell eingeben."
            ElseIf Not SessionManager.HasDefaultFilePassword() Then
                Return "Im Profil ist kein Standard-Dateipasswort gespeichert."
            End If
        ElseIf String.IsNullOrWhiteSpace(txtPassword.Password) Then
            Return "Bitte ein Passwort eingeben."
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The caller owns the returned array and must zero it, as Read_Click does in its Finally. A
    ''' typed password is UTF-8 encoded. A whitespace-only password is rejected, but surrounding
    ''' spaces are otherwise kept.
    ''' </summary>
    Private Function GetPasswordBytes() As Byte()
        If rbUseLoginKey.IsChecked = True Then
            If Not SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Es ist kein Profil angemeldet.")
            End If
            Dim defaultPassword = SessionManager.GetDefaultFilePasswordBytes()
            If defaultPassword Is Nothing OrElse defaultPassword.Length = 0 Then
                ' Wiped here because this array is never handed to a caller that could zero it.
                HeimdallCrypto.SecureZero(defaultPassword)
                Throw New InvalidOperationException("Im Profil ist kein Standard-Dateipasswort gespeichert.")
            End If
            Return defaultPassword
        End If
        If String.IsNullOrWhiteSpace(txtPassword.Password) Then
            Throw New InvalidOperationException("Bitte ein Passwort eingeben.")
        End If
        Return Encoding.UTF8.GetBytes(txtPassword.Password)
    End Function

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        _readCancellation?.Cancel()
        txtStatus.Text = "Abbruch angefordert. Die laufende Schlüsselableitung wird noch beendet."
    End Sub

    Private Sub EntrySelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _isReady Then
            Return
        End If
        Dim entry = TryCast(dgEntries.SelectedItem, FileInformationEntry)
        ' Cleared first so rows of the previously selected entry do not remain when the new entry
        ' failed.
        itemsInformation.ItemsSource = Nothing
        If entry Is Nothing Then
            txtEntryStatus.Text = "Bitte einen Eintrag auswählen."
            Return
        End If
        txtEntryStatus.Text = entry.Message
        If entry.IsSuccess Then
            itemsInformation.ItemsSource = FileInformationReader.BuildDisplayRows(entry)
        End If
    End Sub

    Private Async Sub Read_Click(sender As Object, e As RoutedEventArgs)
        ' Guards against a second click starting another read while one is still awaiting.
        If _isBusy Then
            Return
        End If
        Dim reason = GetMissingReason()
        If reason.Length > 0 Then
            txtStatus.Text = reason
            UpdateUiState()
            Return
        End If
        Dim passwordBytes As Byte() = Nothing
        Dim operation As IDisposable = Nothing
        Dim cancellation As New CancellationTokenSource()
        _readCancellation = cancellation
        _isBusy = True
        Try
            ' Acquired inside Try so the Finally releases it even when later steps throw; if this
            ' call throws, operation stays Nothing.
            operation = HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.FileInformationRead)
            ClearInformation()
            UpdateUiState()
            Dim filePath = txtFile.Text.Trim()
            ' Obtained after the UI is already in busy state; its exceptions land in the general
            ' Catch and show their message.
            passwordBytes = GetPasswordBytes()
            Dim progress = New Progress(Of Integer)(
                Sub(index)
                    ' Progress created on the UI thread posts this callback back to the UI thread,
                    ' where it can arrive after the read has ended. These checks drop such late
                    ' reports.
                    If ReferenceEquals(_readCancellation, cancellation) AndAlso Not cancellation.IsCancellationRequested AndAlso IsLoaded AndAlso _isBusy Then
                        txtStatus.Text = $"Lese Informationen zu Eintrag {index} …"
                    End If
                End Sub)
            Dim result = Await Task.Run(
                    Function() FileInformationReader.Read(filePath, passwordBytes, cancellation.Token, progress))
            ' If the reader returns normally after cancellation was requested, this turns the
            ' result into the cancelled branch instead of displaying it.
            cancellation.Token.ThrowIfCancellationRequested()
            ' The view may have been unloaded while awaiting; results are then discarded.
            If IsLoaded Then
                dgEntries.ItemsSource = result.Entries
                Dim successCount = result.Entries.Where(Function(entry) entry.IsSuccess).Count()
                ' E.g. 5 entries with 3 successes give "5 Einträge · 3 gelesen · 2 nicht lesbar".
                txtEntrySummary.Text = $"{result.Entries.Count} Einträge · {successCount} gelesen · {result.Entries.Count - successCount} nicht lesbar"
                txtStatus.Text = If(result.StoppedEarly, "Lesen wegen eines Strukturfehlers beendet. Bereits gelesene Einträge bleiben verfügbar.", "Dateiinformationen geladen. Dateiinhalt nicht vollständig geprüft.")
                If result.Entries.Count > 0 Then
                    ' Selecting the first row raises EntrySelectionChanged, which fills the detail
                    ' list.
                    dgEntries.SelectedIndex = 0
                End If
            End If
        Catch ex As OperationCanceledException
            txtStatus.Text = "Lesen abgebrochen."
        Catch ex As Exception
            txtStatus.Text = "Informationen konnten nicht geladen werden: " & ex.Message
        Finally
            ' Nested Try/Finally blocks make each cleanup step run even if an earlier one throws.
            ' The password is zeroed first, and the critical operation is released last.
            Try
                HeimdallCrypto.SecureZero(passwordBytes)
            Finally
                Try
                    _readCancellation = Nothing
                    _isBusy = False
                    cancellation.Dispose()
                    UpdateUiState()
                Finally
                    operation?.Dispose()
                End Try
            End Try
        End Try
    End Sub

End Class
