' Hosts a WebView2 browser confined to HTTP and HTTPS, backed by a throwaway profile folder per
' window. The constructor validates the start address and picks the folder. The Loaded handler
' then builds an in-private environment on that folder, hardens its settings, attaches the event
' handlers and navigates. The CoreWebView2 handlers cancel other schemes, downloads, permissions
' and popups, and keep the status text, address bar and buttons in step. Closing is intercepted
' once: the session is cleared, the control disposed, browser exit awaited and the folder deleted
' before the window is allowed to close for real.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows
Imports Microsoft.Web.WebView2.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports Microsoft.Web.WebView2.Wpf

Partial Public Class HeimdallPrivateBrowserWindow

    ''' <summary>
    ''' Already normalized by the constructor; loaded once initialization finishes.
    ''' </summary>
    Private ReadOnly _initialUrl As String
    ''' <summary>
    ''' Per-window user data folder for WebView2, named by a GUID in "N" format (32 hex digits, no
    ''' hyphens), so no two windows share cookies or cache; it is deleted on shutdown.
    ''' </summary>
    Private ReadOnly _sessionDataFolder As String
    ''' <summary>
    ''' Kept so shutdown can listen for BrowserProcessExited; stays Nothing if initialization failed
    ''' before CreateAsync returned.
    ''' </summary>
    Private _environment As CoreWebView2Environment
    ''' <summary>
    ''' Set only after settings and handlers are in place; NavigateTo ignores calls until then, and
    ''' it also stops a second initialization.
    ''' </summary>
    Private _isInitialized As Boolean
    ''' <summary>
    ''' Set on the first intercepted close; later close attempts return early and
    ''' UpdateNavigationState keeps the navigate button off.
    ''' </summary>
    Private _isClosingSession As Boolean
    ''' <summary>
    ''' Set after shutdown completes so the second Close() passes straight through the Closing
    ''' handler.
    ''' </summary>
    Private _allowClose As Boolean
    ''' <summary>
    ''' Remembered so focus returns to the button that opened the help slider when it closes.
    ''' </summary>
    Private _lastHelpButton As Button

    Private Sub btnBrowserHelp_Click(sender As Object, e As RoutedEventArgs)
        ' TryCast yields Nothing for a non-Button sender, and the Closed handler then skips
        ' refocusing.
        _lastHelpButton = TryCast(sender, Button)
        BrowserHelpSlider.ShowHelp("Url/PrivaterBrowser.json")
    End Sub

    Private Sub BrowserHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    Public Sub New(initialUrl As String)
        InitializeComponent()

        ' These touch named XAML elements, so they must run after InitializeComponent.
        ConfigureToolTips()
        UpdateFooterVersion()

        Dim normalizedUrl As String = Nothing
        ' An invalid address throws before any session path is computed; the folder itself is only
        ' created during initialization.
        If Not TryNormalizeHttpUrl(initialUrl, normalizedUrl) Then
            Throw New ArgumentException("Die angegebene Adresse ist keine gültige HTTP- oder HTTPS-URL.", NameOf(initialUrl))
        End If

        _initialUrl = normalizedUrl

        Dim privateBrowserRoot As String = Path.Combine(
            Path.GetTempPath(),
            "Heimdall",
            "PrivateBrowser")
        ' Builds a path such as <temp>\Heimdall\PrivateBrowser\ followed by the 32-character GUID.
        _sessionDataFolder = Path.Combine(privateBrowserRoot, Guid.NewGuid().ToString("N"))
    End Sub

    Public Shared Function TryNormalizeHttpUrl(value As String, ByRef normalizedUrl As String) As Boolean
        ' Cleared first so the ByRef output is Nothing on every False path.
        normalizedUrl = Nothing

        ' If(value, ...) turns a Nothing argument into an empty string before Trim.
        Dim candidate As String = (If(value, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(candidate) Then
            Return False
        End If

        If candidate.IndexOf("://", StringComparison.Ordinal) < 0 Then
            candidate = "https://" & candidate
        End If

        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(candidate, UriKind.Absolute, parsedUri) Then
            Return False
        End If

        If Not String.Equals(parsedUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(parsedUri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(parsedUri.Host) Then
            Return False
        End If

        normalizedUrl = parsedUri.AbsoluteUri
        Return True
    End Function

    Private Sub NavigateFromAddressBar()
        Dim normalizedUrl As String = Nothing
        ' On rejection the text is selected so the user can retype it at once.
        If Not TryNormalizeHttpUrl(txtAddress.Text, normalizedUrl) Then
            HeimdallDialogService.ShowWarning("Adresse kann nicht geöffnet werden",
                                              "Der private Heimdall-Browser erlaubt ausschließlich gültige HTTP- und HTTPS-Adressen.",
                                              Nothing)
            txtAddress.Focus()
            txtAddress.SelectAll()
            Return
        End If

        NavigateTo(normalizedUrl)
    End Sub

    ''' <summary>
    ''' Silently drops calls before initialization or with an invalid URL, and re-normalizes so
    ''' callers may pass raw strings.
    ''' </summary>
    Private Sub NavigateTo(url As String)
        If Not _isInitialized OrElse webView.CoreWebView2 Is Nothing Then
            Return
        End If

        Dim normalizedUrl As String = Nothing
        If TryNormalizeHttpUrl(url, normalizedUrl) Then
            webView.CoreWebView2.Navigate(normalizedUrl)
        End If
    End Sub

    Private Sub btnNavigate_Click(sender As Object, e As RoutedEventArgs)
        NavigateFromAddressBar()
    End Sub

    Private Sub txtAddress_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Key.Enter and Key.Return name the same key value; Handled stops the key press from
        ' travelling further.
        If e.Key = Key.Enter OrElse e.Key = Key.Return Then
            e.Handled = True
            NavigateFromAddressBar()
        End If
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs)
        ' CoreWebView2 is Nothing until initialization finishes, so toolbar clicks before then do
        ' nothing.
        If webView.CoreWebView2 IsNot Nothing AndAlso webView.CoreWebView2.CanGoBack Then
            webView.CoreWebView2.GoBack()
        End If
    End Sub

    Private Sub btnForward_Click(sender As Object, e As RoutedEventArgs)
        If webView.CoreWebView2 IsNot Nothing AndAlso webView.CoreWebView2.CanGoForward Then
            webView.CoreWebView2.GoForward()
        End If
    End Sub

    Private Sub btnReload_Click(sender As Object, e As RoutedEventArgs)
        If webView.CoreWebView2 IsNot Nothing Then
            webView.CoreWebView2.Reload()
        End If
    End Sub

    ''' <summary>
    ''' Runs for every navigation, including links, redirects and the initial load. Only about:blank
    ''' and URIs that normalize to http or https pass; everything else is cancelled.
    ''' </summary>
    Private Sub CoreWebView2_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        If String.Equals(e.Uri, "about:blank", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim normalizedUrl As String = Nothing
        If e.Uri IsNot Nothing AndAlso e.Uri.IndexOf("://", StringComparison.Ordinal) >= 0 AndAlso
           TryNormalizeHttpUrl(e.Uri, normalizedUrl) Then
            ' The status text tells encrypted loads apart from plain HTTP ones by the normalized
            ' scheme.
            If normalizedUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                txtBrowserStatus.Text = "Private HTTPS-Sitzung · Seite wird geladen …"
            Else
                txtBrowserStatus.Text = "Private Sitzung · unverschlüsselte HTTP-Verbindung wird geladen …"
            End If

            Return
        End If

        e.Cancel = True
        txtBrowserStatus.Text = "Navigation blockiert: Nur HTTP und HTTPS sind erlaubt."
    End Sub

    Private Sub CoreWebView2_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
            ' Uses the control's current Source rather than the navigation arguments to decide
            ' whether the page is HTTPS.
            If Not webView.Source Is Nothing AndAlso String.Equals(webView.Source.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                txtBrowserStatus.Text = "Private HTTPS-Sitzung aktiv."
            Else
                txtBrowserStatus.Text = "Private Sitzung aktiv."
            End If
        Else
            txtBrowserStatus.Text = "Die Seite konnte nicht vollständig geladen werden."
        End If

        ' CanGoBack and CanGoForward may have changed with this navigation, so the buttons are
        ' refreshed.
        UpdateNavigationState()
    End Sub

    Private Sub CoreWebView2_SourceChanged(sender As Object,
                                           e As CoreWebView2SourceChangedEventArgs)
        ' about:blank is not copied into the address bar, so the previous or typed address stays
        ' visible.
        If webView.Source IsNot Nothing AndAlso Not String.Equals(webView.Source.AbsoluteUri, "about:blank", StringComparison.OrdinalIgnoreCase) Then
            txtAddress.Text = webView.Source.AbsoluteUri
        End If
    End Sub

    Private Sub CoreWebView2_HistoryChanged(sender As Object, e As Object)
        UpdateNavigationState()
    End Sub

    Private Sub CoreWebView2_DocumentTitleChanged(sender As Object, e As Object)
        If webView.CoreWebView2 IsNot Nothing Then
            Dim documentTitle As String = If(webView.CoreWebView2.DocumentTitle, String.Empty).Trim()
            ' An empty or whitespace title falls back to the generic session caption.
            txtWindowCaption.Text = If(String.IsNullOrWhiteSpace(documentTitle), "Private Sitzung", documentTitle)
        End If
    End Sub

    ''' <summary>
    ''' Handled = True without a replacement window suppresses the popup; a valid http or https
    ''' target is loaded in this same view instead.
    ''' </summary>
    Private Sub CoreWebView2_NewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        e.Handled = True

        Dim normalizedUrl As String = Nothing
        If TryNormalizeHttpUrl(e.Uri, normalizedUrl) Then
            NavigateTo(normalizedUrl)
        Else
            txtBrowserStatus.Text = "Neues Browserfenster blockiert."
        End If
    End Sub

    ''' <summary>
    ''' Every download is cancelled, so no file from the session reaches disk through the download
    ''' path.
    ''' </summary>
    Private Sub CoreWebView2_DownloadStarting(sender As Object, e As CoreWebView2DownloadStartingEventArgs)
        e.Cancel = True
        txtBrowserStatus.Text = "Download blockiert: Private Sitzungen speichern keine Downloads."
    End Sub

    Private Sub CoreWebView2_PermissionRequested(sender As Object, e As CoreWebView2PermissionRequestedEventArgs)
        ' Each permission request is denied, and SavesInProfile = False keeps the denial from
        ' being stored in the profile.
        e.State = CoreWebView2PermissionState.Deny
        e.SavesInProfile = False
        txtBrowserStatus.Text = "Webseitenberechtigung blockiert."
    End Sub

    ''' <summary>
    ''' Called after initialization, on history changes and after each completed navigation; with no
    ''' CoreWebView2, every navigation button is off.
    ''' </summary>
    Private Sub UpdateNavigationState()
        If webView.CoreWebView2 Is Nothing Then
            btnBack.IsEnabled = False
            btnForward.IsEnabled = False
            btnReload.IsEnabled = False
            btnNavigate.IsEnabled = False
            Return
        End If

        btnBack.IsEnabled = webView.CoreWebView2.CanGoBack
        btnForward.IsEnabled = webView.CoreWebView2.CanGoForward
        btnReload.IsEnabled = True
        ' Navigation stays disabled once closing has begun, even if history events still arrive.
        btnNavigate.IsEnabled = Not _isClosingSession
    End Sub

    ''' <summary>
    ''' Also disables the address box and close button; nothing re-enables them because the window
    ''' closes when shutdown ends.
    ''' </summary>
    Private Sub SetClosingUiState()
        txtBrowserStatus.Text = "Private Sitzung wird beendet und verworfen …"
        txtAddress.IsEnabled = False
        btnBack.IsEnabled = False
        btnForward.IsEnabled = False
        btnReload.IsEnabled = False
        btnNavigate.IsEnabled = False
        btnClose.IsEnabled = False
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnMinimize,
                           "Minimieren",
                           "Minimiert das private Browserfenster.")
        UpdateMaximizeRestoreToolTip()
        SetHeimdallToolTip(btnClose,
                           "Private Sitzung schließen",
                           "Beendet die private Browsersitzung, verwirft die Sitzungsdaten und schließt das Fenster.")
        SetHeimdallToolTip(btnBack,
                           "Zurück",
                           "Wechselt zur vorherigen Seite im Verlauf dieser privaten Sitzung.")
        SetHeimdallToolTip(btnForward,
                           "Vor",
                           "Wechselt zur nächsten Seite im Verlauf dieser privaten Sitzung.")
        SetHeimdallToolTip(btnReload,
                           "Neu laden",
                           "Lädt die geöffnete Webseite erneut.")
        SetHeimdallToolTip(txtAddress,
                           "Webadresse",
                           "HTTP- oder HTTPS-Adresse eingeben. Fehlt das Protokoll, verwendet Heimdall automatisch HTTPS.")
        SetHeimdallToolTip(btnNavigate,
                           "Adresse öffnen",
                           "Öffnet die eingegebene Adresse in der privaten Browsersitzung.")
    End Sub

    ''' <summary>
    ''' The null check covers calls made before the XAML element exists.
    ''' </summary>
    Private Sub UpdateMaximizeRestoreToolTip()
        If btnMaximizeRestore Is Nothing Then
            Return
        End If

        If WindowState = WindowState.Maximized Then
            SetHeimdallToolTip(btnMaximizeRestore,
                               "Wiederherstellen",
                               "Stellt die vorherige Fenstergröße wieder her.")
        Else
            SetHeimdallToolTip(btnMaximizeRestore,
                               "Maximieren",
                               "Vergrößert das Browserfenster auf die verfügbare Bildschirmfläche.")
        End If
    End Sub

    ''' <summary>
    ''' Builds a two-line tooltip, a title plus wrapped text capped at 360 px. Missing style
    ''' resources yield Nothing through TryCast, which leaves the default style.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, toolTipTitle As String, toolTipText As String)
        If element Is Nothing Then
            Return
        End If

        Dim contentPanel As New StackPanel()

        Dim titleBlock As New TextBlock() With {
            .Text = toolTipTitle
        }

        Dim textLine As New TextBlock() With {
            .Text = toolTipText,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 360
        }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textLine.Style = TryCast(TryFindResource("TooltipText"), Style)

        contentPanel.Children.Add(titleBlock)
        contentPanel.Children.Add(textLine)

        element.ToolTip = New ToolTip() With {
            .Content = contentPanel
        }

        ' Keeps tooltips visible on disabled buttons, for example during closing.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then
            Return
        End If

        ' GetEntryAssembly can return Nothing in some hosts, hence the fallback to the executing
        ' assembly.
        Dim entryAssembly = System.Reflection.Assembly.GetEntryAssembly()
        If entryAssembly Is Nothing Then
            entryAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim appVersion = entryAssembly.GetName().Version
        txtFooterVersion.Text = If(appVersion Is Nothing,
        "Heimdall",
        "Heimdall V" & FormatDisplayVersion(appVersion))
    End Sub

    Private Shared Function FormatDisplayVersion(versionInfo As Version) As String
        If versionInfo Is Nothing Then
            Return String.Empty
        End If

        Dim result = versionInfo.Major.ToString() & "." & versionInfo.Minor.ToString()

        If versionInfo.Build > 0 OrElse versionInfo.Revision > 0 Then
            result &= "." & Math.Max(0, versionInfo.Build).ToString()
        End If

        If versionInfo.Revision > 0 Then
            result &= "." & versionInfo.Revision.ToString()
        End If

        Return result
    End Function

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then
            Return
        End If

        ' A double click toggles maximize instead of starting a drag.
        If e.ClickCount = 2 Then
            ToggleWindowState()
            Return
        End If

        ' DragMove throws when the left button is no longer pressed; that case is ignored.
        Try
            DragMove()
        Catch
        End Try
    End Sub

    Private Sub btnMinimize_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub btnMaximizeRestore_Click(sender As Object, e As RoutedEventArgs)
        ToggleWindowState()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub ToggleWindowState()
        WindowState = If(WindowState = WindowState.Maximized,
        WindowState.Normal,
        WindowState.Maximized)

        ' The glyph and tooltip are updated after the state change so they describe the next
        ' action.
        btnMaximizeRestore.Content = If(WindowState = WindowState.Maximized,
        "❐",
        "□")

        UpdateMaximizeRestoreToolTip()
    End Sub

    Private Async Sub HeimdallPrivateBrowserWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Async Sub is needed for the event signature; InitializePrivateBrowserAsync catches its
        ' own exceptions.
        Await InitializePrivateBrowserAsync()
    End Sub

    Private Async Function InitializePrivateBrowserAsync() As Task
        If _isInitialized Then
            Return
        End If

        Try
            ' The folder must exist before it is handed to CreateAsync as the user data folder.
            Directory.CreateDirectory(_sessionDataFolder)
            _environment = Await CoreWebView2Environment.CreateAsync(
                browserExecutableFolder:=Nothing,
                userDataFolder:=_sessionDataFolder,
                options:=Nothing)

            Dim controllerOptions = _environment.CreateCoreWebView2ControllerOptions()
            ' In-private mode is added on top of the throwaway folder.
            controllerOptions.IsInPrivateModeEnabled = True

            Await webView.EnsureCoreWebView2Async(_environment, controllerOptions)

            ' Disables dev tools, autofill, password saving, host objects and web messaging, so
            ' pages get no bridge into the application.
            Dim settings = webView.CoreWebView2.Settings
            settings.AreDevToolsEnabled = False
            settings.IsPasswordAutosaveEnabled = False
            settings.IsGeneralAutofillEnabled = False
            settings.IsStatusBarEnabled = False
            settings.AreHostObjectsAllowed = False
            settings.IsWebMessageEnabled = False

            ' ShutdownPrivateSessionAsync removes these handlers using the same method references.
            AddHandler webView.CoreWebView2.NavigationStarting, AddressOf CoreWebView2_NavigationStarting
            AddHandler webView.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            AddHandler webView.CoreWebView2.SourceChanged, AddressOf CoreWebView2_SourceChanged
            AddHandler webView.CoreWebView2.HistoryChanged, AddressOf CoreWebView2_HistoryChanged
            AddHandler webView.CoreWebView2.DocumentTitleChanged, AddressOf CoreWebView2_DocumentTitleChanged
            AddHandler webView.CoreWebView2.NewWindowRequested, AddressOf CoreWebView2_NewWindowRequested
            AddHandler webView.CoreWebView2.DownloadStarting, AddressOf CoreWebView2_DownloadStarting
            AddHandler webView.CoreWebView2.PermissionRequested, AddressOf CoreWebView2_PermissionRequested

            ' Must be set before NavigateTo, which returns early while it is False.
            _isInitialized = True
            UpdateNavigationState()
            txtBrowserStatus.Text = "Private Sitzung aktiv."
            NavigateTo(_initialUrl)
        Catch ex As Exception
            txtBrowserStatus.Text = "Private Sitzung konnte nicht gestartet werden."
            HeimdallDialogService.ShowError("Heimdall - Privater Browser konnte nicht gestartet werden",
                                            "WebView2 konnte nicht initialisiert werden." & Environment.NewLine & Environment.NewLine & ex.Message,
                                            Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Two-pass close: the first attempt is cancelled, the session is shut down, and Close() is
    ''' called again with _allowClose set. Close attempts made while shutdown is running are
    ''' cancelled and ignored.
    ''' </summary>
    Private Async Sub HeimdallPrivateBrowserWindow_Closing(sender As Object, e As CancelEventArgs)
        If _allowClose Then
            Return
        End If

        e.Cancel = True

        If _isClosingSession Then
            Return
        End If

        _isClosingSession = True
        SetClosingUiState()
        Await ShutdownPrivateSessionAsync()
        _allowClose = True
        Close()
    End Sub

    ''' <summary>
    ''' Order matters: clear browsing data, detach handlers, dispose the control, wait for the
    ''' browser process to exit, then delete the folder. Deleting it while browser processes still
    ''' hold files in it typically fails.
    ''' </summary>
    Private Async Function ShutdownPrivateSessionAsync() As Task
        If webView.CoreWebView2 IsNot Nothing Then
            Try
                ' Failures are swallowed so the rest of shutdown always runs.
                Await webView.CoreWebView2.Profile.ClearBrowsingDataAsync()
            Catch
            End Try

            RemoveHandler webView.CoreWebView2.NavigationStarting, AddressOf CoreWebView2_NavigationStarting
            RemoveHandler webView.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            RemoveHandler webView.CoreWebView2.SourceChanged, AddressOf CoreWebView2_SourceChanged
            RemoveHandler webView.CoreWebView2.HistoryChanged, AddressOf CoreWebView2_HistoryChanged
            RemoveHandler webView.CoreWebView2.DocumentTitleChanged, AddressOf CoreWebView2_DocumentTitleChanged
            RemoveHandler webView.CoreWebView2.NewWindowRequested, AddressOf CoreWebView2_NewWindowRequested
            RemoveHandler webView.CoreWebView2.DownloadStarting, AddressOf CoreWebView2_DownloadStarting
            RemoveHandler webView.CoreWebView2.PermissionRequested, AddressOf CoreWebView2_PermissionRequested
        End If

        Dim browserProcessesExitedTask As TaskCompletionSource(Of Boolean) = Nothing
        Dim browserProcessExitedHandler As EventHandler(Of CoreWebView2BrowserProcessExitedEventArgs) = Nothing

        If _environment IsNot Nothing Then
            ' RunContinuationsAsynchronously keeps the code after the await from running inline
            ' inside the event callback. TrySetResult tolerates the event firing more than once.
            browserProcessesExitedTask = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            browserProcessExitedHandler =
                Sub(s, args)
                    browserProcessesExitedTask.TrySetResult(True)
                End Sub
            ' Subscribed before Dispose so an exit caused by disposal is not missed.
            AddHandler _environment.BrowserProcessExited, browserProcessExitedHandler
        End If

        Try
            CType(webView, IDisposable).Dispose()
        Catch
        End Try

        Try
            If browserProcessesExitedTask IsNot Nothing Then
                ' Waits for process exit or 2500 ms, whichever comes first; the timeout does not
                ' throw. Without an environment, a short 150 ms pause is used instead.
                Await Task.WhenAny(browserProcessesExitedTask.Task, Task.Delay(2500))
            Else
                Await Task.Delay(150)
            End If
        Finally
            ' The handler is always removed, even if the wait is interrupted.
            If _environment IsNot Nothing AndAlso browserProcessExitedHandler IsNot Nothing Then
                Try
                    RemoveHandler _environment.BrowserProcessExited, browserProcessExitedHandler
                Catch
                End Try
            End If
        End Try

        Await DeleteSessionFolderBestEffortAsync()
    End Function

    ''' <summary>
    ''' Best-effort deletion: up to 10 attempts with 150 ms between failures, so at most 9 waits
    ''' (about 1350 ms). After the last failure the folder is left in place without an error.
    ''' </summary>
    Private Async Function DeleteSessionFolderBestEffortAsync() As Task
        If String.IsNullOrWhiteSpace(_sessionDataFolder) Then
            Return
        End If

        For attempt As Integer = 1 To 10
            Dim retryDeletion As Boolean = False

            Try
                If Directory.Exists(_sessionDataFolder) Then
                    Directory.Delete(_sessionDataFolder, True)
                End If

                Return
            Catch
                ' On attempt 10 this is False, so there is no pointless final delay.
                retryDeletion = attempt < 10
            End Try

            If retryDeletion Then
                Await Task.Delay(150)
            End If
        Next
    End Function

End Class
