' Runs the application's main window: a sidebar of five accordion sub-menus that swap pages into
' MainContent, a login popup that unlocks a profile through SessionManager, and a
' notification-area icon that keeps the program running while the window is minimized. Navigation
' handlers share one pattern: expand or toggle the matching sub-menu, clear every button's Tag and
' mark the active ones, set the title and help path, then assign a view. Pages that need an
' unlocked profile check SessionManager first. The password manager, notes and URL views are
' created once and cached, so they can be synced on logout and close and unloaded on timeout.
' Startup runs in order: the constructor loads profiles and shows the dashboard, Loaded builds the
' tray, hotkey and session timeout and tries one auto-login, and ContentRendered may open the
' first-run wizard once.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Views

Class MainWindow

    ''' <summary>
    ''' Fixed pixel heights that each sub-menu host is animated to when it opens. The host is driven
    ''' to exactly this value rather than to its measured content, so each constant must match the
    ''' space its sub-menu's buttons need.
    ''' </summary>
    Private Const EncryptSubMenuExpandedHeight As Double = 308R
    Private Const PasswordToolsSubMenuExpandedHeight As Double = 132R
    ''' <summary>
    ''' Created once in MainWindow_Loaded and disposed by a Closed handler added there, not in
    ''' OnClosed.
    ''' </summary>
    Private _quickCryptHotkey As QuickCryptHotkeyService
    ''' <summary>
    ''' Help document path for the page now shown. SetWindowTitle sets it, and btnPageHelp_Click
    ''' reads it. Nothing or empty means the page has no help, and the help button is hidden.
    ''' </summary>
    Private _currentPageHelpPath As String = Nothing
    Private Const UtilsSubMenuExpandedHeight As Double = 132R
    Private Const AccessIdentitySubMenuExpandedHeight As Double = 176R
    Private Const SettingsSubMenuExpandedHeight As Double = 308R
    ''' <summary>
    ''' Names each accordion group so CollapseOtherSubMenus can spare one of them. None spares no
    ''' group, which is how CollapseAllSubMenus closes all of them.
    ''' </summary>
    Private Enum SidebarSubMenu
        None
        Encryption
        PasswordTools
        Utils
        AccessIdentity
        Settings
    End Enum
    ''' <summary>
    ''' Open flags for the five sub-menus. They must change together with the animations: the Expand
    ''' and Collapse methods set the flag before animating, and CollapseOtherSubMenus only collapses
    ''' groups whose flag is True.
    ''' </summary>
    Private _isEncryptSubMenuOpen As Boolean = False
    Private _isPasswordToolsSubMenuOpen As Boolean = False
    Private _isUtilsSubMenuOpen As Boolean = False
    Private _isAccessIdentitySubMenuOpen As Boolean = False
    Private _isSettingsSubMenuOpen As Boolean = False
    ''' <summary>
    ''' These three views are cached across navigations instead of being recreated, so their loaded
    ''' profile data survives page switches. That is why logout, close and timeout must reach them
    ''' through these fields.
    ''' </summary>
    Private _passwordManagerView As PasswordManagerView
    Private _notesView As NotesView
    Private _urlView As UrlView
    ''' <summary>
    ''' Guards so auto-login runs at most once per window, even if Loaded is raised again.
    ''' </summary>
    Private _startupAutoLoginAttempted As Boolean = False
    ''' <summary>
    ''' Ensures the first-run wizard check runs only on the first ContentRendered.
    ''' </summary>
    Private _firstRunWelcomeShown As Boolean = False
    ''' <summary>
    ''' Created in MainWindow_Loaded with LogoutAfterTimeout as its callback. It stays Nothing until
    ''' then, which UpdateTrayMenu checks before enabling the stay-logged-in item.
    ''' </summary>
    Private _sessionTimeout As SessionTimeoutService
    Private _trayIcon As Forms.NotifyIcon
    Private _trayMenu As Forms.ContextMenuStrip
    Private _trayStatusLabel As Forms.ToolStripLabel
    Private _trayRestoreItem As Forms.ToolStripMenuItem
    Private _trayLockItem As Forms.ToolStripMenuItem
    Private _trayStayItem As Forms.ToolStripMenuItem
    Private _trayExitItem As Forms.ToolStripMenuItem
    ''' <summary>
    ''' Holds the icon taken from the executable so OnClosed can dispose it. It stays Nothing when
    ''' extraction fails and the shared system shield icon is used instead.
    ''' </summary>
    Private _trayOwnedIcon As System.Drawing.Icon
    ''' <summary>
    ''' Last non-minimized window state, recorded in MainWindow_StateChanged. RestoreFromTray
    ''' returns the window to this state, so a window that was normal before minimizing comes back
    ''' normal, not maximized.
    ''' </summary>
    Private _restoreWindowState As WindowState = WindowState.Maximized

    ''' <summary>
    ''' Enforces accordion behaviour by closing every open group except keepOpen. Checking each flag
    ''' first means groups that are already closed are not animated again.
    ''' </summary>
    Private Sub CollapseOtherSubMenus(keepOpen As SidebarSubMenu)
        If keepOpen <> SidebarSubMenu.Encryption AndAlso _isEncryptSubMenuOpen Then CollapseEncryptSubMenu()
        If keepOpen <> SidebarSubMenu.PasswordTools AndAlso _isPasswordToolsSubMenuOpen Then CollapsePasswordToolsSubMenu()
        If keepOpen <> SidebarSubMenu.Utils AndAlso _isUtilsSubMenuOpen Then CollapseUtilsSubMenu()
        If keepOpen <> SidebarSubMenu.AccessIdentity AndAlso _isAccessIdentitySubMenuOpen Then CollapseAccessIdentitySubMenu()
        If keepOpen <> SidebarSubMenu.Settings AndAlso _isSettingsSubMenuOpen Then CollapseSettingsSubMenu()
    End Sub

    Private Sub CollapseAllSubMenus()
        CollapseOtherSubMenus(SidebarSubMenu.None)
    End Sub

    ''' <summary>
    ''' Rebuilds the login combo box from the profiles folder, then preselects the profile that last
    ''' logged in successfully and enables or disables the login controls depending on whether any
    ''' profile was found.
    ''' </summary>
    Private Sub LoadLoginProfiles()
        ' Returns early if the named element does not exist yet.
        If cmbProfiles Is Nothing Then Return

        cmbProfiles.Items.Clear()
        ' Creates the profiles folder if it is missing, so that enumerating it for a first launch
        ' finds nothing instead of failing.
        Dim profilesFolder = GetProfilesFolderPath()

        If Not Directory.Exists(profilesFolder) Then
            Directory.CreateDirectory(profilesFolder)
        End If

        ' Each candidate is checked through its inspection path and envelope. A profile is listed
        ' only when that file exists and its envelope loads, but the item keeps the original
        ' profile path for login.
        For Each profilePath In ProfilePasswordChangeService.GetLoginProfilePaths(profilesFolder)
            ' Any exception while reading one profile is swallowed, so a single broken file drops
            ' only that entry and the rest of the list still loads.
            Try
                Dim inspectionPath = ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath)
                If String.IsNullOrWhiteSpace(inspectionPath) OrElse Not File.Exists(inspectionPath) Then Continue For
                Dim envelope = ProfileFileService.LoadEnvelope(inspectionPath)
                If envelope Is Nothing Then Continue For
                ' Fallback chain for the label: DisplayName, then ProfileName, then the file name
                ' without its extension. For example, a profile file work.profile whose envelope
                ' has both names blank is listed as work.
                Dim displayName = envelope.DisplayName
                If String.IsNullOrWhiteSpace(displayName) Then displayName = envelope.ProfileName
                If String.IsNullOrWhiteSpace(displayName) Then displayName = IO.Path.GetFileNameWithoutExtension(profilePath)
                cmbProfiles.Items.Add(New LoginProfileItem With {
                .DisplayName = displayName,
                .ProfilePath = profilePath
            })
            Catch
            End Try
        Next

        If cmbProfiles.Items.Count > 0 Then
            Dim preferredIndex = 0
            ' Matches on file name only and ignores case, so PROFILE.X and profile.x count as the
            ' same profile. If there is no match or no stored name, the first entry (index 0)
            ' stays selected.
            Dim lastProfileFileName = LocalUiStateService.GetLastSuccessfulProfileFileName()

            If Not String.IsNullOrWhiteSpace(lastProfileFileName) Then
                For i As Integer = 0 To cmbProfiles.Items.Count - 1
                    Dim item = TryCast(cmbProfiles.Items(i), LoginProfileItem)
                    If item IsNot Nothing AndAlso
                   String.Equals(IO.Path.GetFileName(item.ProfilePath), lastProfileFileName, StringComparison.OrdinalIgnoreCase) Then
                        preferredIndex = i
                        Exit For
                    End If
                Next
            End If

            ' Login is only possible when there is something to select. The else branch disables
            ' the combo box, password box and button and tells the user to create a profile first.
            cmbProfiles.SelectedIndex = preferredIndex
            cmbProfiles.IsEnabled = True
            btnLogin.IsEnabled = True

            txtPopupPassword.IsEnabled = True
            txtLoginHint.Text = "Profil auswählen und anmelden."
        Else
            cmbProfiles.IsEnabled = False
            btnLogin.IsEnabled = False

            txtPopupPassword.IsEnabled = False
            txtLoginHint.Text = "Kein Profil vorhanden. Erstelle zuerst unter Zugriff & Identität ein Profil."
        End If
    End Sub


    ''' <summary>
    ''' Returns Nothing when the selection is empty or is not a LoginProfileItem, and btnLogin_Click
    ''' handles that case.
    ''' </summary>
    Private Function GetSelectedLoginProfile() As LoginProfileItem
        Return TryCast(cmbProfiles.SelectedItem, LoginProfileItem)
    End Function

    ''' <summary>
    ''' Combo box entry that pairs the label with the profile file path. ToString returns
    ''' DisplayName, which a ComboBox shows by default for plain objects.
    ''' </summary>
    Private NotInheritable Class LoginProfileItem
        Public Property DisplayName As String
        Public Property ProfilePath As String
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    Private Shared Function GetProfilesFolderPath() As String
        Return HeimdallPaths.ProfilesDirectory
    End Function

    Public Sub New()
        InitializeComponent()

        ' Lets QuickCryptProfileService ask whether a critical operation is running by routing the
        ' question to HeimdallOperationService.
        QuickCryptProfileService.CriticalOperationCheck = Function()
                                                              Return HeimdallOperationService.IsCriticalOperationActive
                                                          End Function

        ' All five sub-menus start fully collapsed. Height 0, opacity 0 and offset −8 are the same
        ' targets the Collapse methods animate to, so the first expand starts from a consistent
        ' state that matches the False flags.
        EncryptSubMenuHost.Height = 0
        EncryptSubMenuHost.Opacity = 0
        EncryptSubMenuTransform.Y = -8

        PasswordToolsSubMenuHost.Height = 0
        PasswordToolsSubMenuHost.Opacity = 0
        PasswordToolsSubMenuTransform.Y = -8

        UtilsSubMenuHost.Height = 0
        UtilsSubMenuHost.Opacity = 0
        UtilsSubMenuTransform.Y = -8

        AccessIdentitySubMenuHost.Height = 0
        AccessIdentitySubMenuHost.Opacity = 0
        AccessIdentitySubMenuTransform.Y = -8

        SettingsSubMenuHost.Height = 0
        SettingsSubMenuHost.Opacity = 0
        SettingsSubMenuTransform.Y = -8

        ' The initial maximized state also matches the default of _restoreWindowState.
        WindowState = WindowState.Maximized

        ' Profiles must load before UpdateUserUI, because UpdateUserUI picks the login hint from
        ' the combo box's item count. UpdateTrayMenu, called from inside it, does nothing here
        ' because the tray is built later in Loaded.
        LoadLoginProfiles()
        UpdateUserUI()
        SetzeAktivenButton(btnDashboard)
        SetWindowTitle("Dashboard", "Dashboard/DashboardBenutzen.json")
        UpdateMaximizeRestoreIcon()
        ' StateChanged handles hiding to the tray. Loaded and ContentRendered run the startup work
        ' that needs a live window.
        AddHandler StateChanged, AddressOf MainWindow_StateChanged
        AddHandler Loaded, AddressOf MainWindow_Loaded
        AddHandler ContentRendered, AddressOf MainWindow_FirstRunContentRendered
        ' The dashboard is the start page and also the page that logout and timeout return to.
        MainContent.Content = New UsbDashboardView()
    End Sub

    ''' <summary>
    ''' Runs once after the first render. The handler detaches itself, and the wizard is queued at
    ''' ApplicationIdle so it opens as a modal window over a fully drawn main window rather than
    ''' during the render pass.
    ''' </summary>
    Private Sub MainWindow_FirstRunContentRendered(sender As Object, e As EventArgs)
        If _firstRunWelcomeShown Then Return

        _firstRunWelcomeShown = True
        RemoveHandler ContentRendered, AddressOf MainWindow_FirstRunContentRendered
        Dispatcher.BeginInvoke(New Action(Sub()
                                              ' By the time the queued callback runs, the window
                                              ' may have closed or shutdown may have begun, so
                                              ' these conditions are checked again before showing
                                              ' anything.
                                              If Not IsLoaded OrElse Dispatcher.HasShutdownStarted OrElse
                                                 Not FirstRunSetupService.ShouldShowWizard() Then
                                                  Return
                                              End If

                                              Dim wizard As New FirstRunWelcomeWindow With {
                       .Owner = Me
                   }
                                              wizard.ShowDialog()
                                              ' A profile created by the wizard must appear in the login list.
                                              RefreshLoginDisplay()
                                          End Sub),
                               System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub


    ''' <summary>
    ''' Startup work that needs a loaded window with a handle. The null checks make each step
    ''' idempotent if Loaded fires more than once.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        InitializeTray()

        If _quickCryptHotkey Is Nothing Then
            _quickCryptHotkey = New QuickCryptHotkeyService(Me)
            ' The hotkey service is disposed from the Closed event rather than from OnClosed, so
            ' it is released when the window closes.
            AddHandler Closed, Sub(s, args) _quickCryptHotkey.Dispose()
        End If

        If _sessionTimeout Is Nothing Then
            ' LogoutAfterTimeout is handed over as the callback, and the dispatcher is passed
            ' along with it.
            _sessionTimeout = New SessionTimeoutService(Dispatcher, AddressOf LogoutAfterTimeout)
        End If

        ' Auto-login is tried only once, and only when nobody is logged in yet. A user who logged
        ' in through the wizard or popup is not logged in again.
        If Not _startupAutoLoginAttempted AndAlso Not SessionManager.IsLoggedIn Then
            _startupAutoLoginAttempted = True

            Try
                Mouse.OverrideCursor = Cursors.Wait
                Dim result = AutoLoginService.TryAutoLogin()

                ' A result that is Nothing or not attempted means auto-login is not set up. The
                ' Return still passes through Finally, so the wait cursor is cleared.
                If result Is Nothing OrElse Not result.Attempted Then
                    Return
                End If

                ' Success is trusted only if SessionManager also reports a session. The profile
                ' path is then remembered, so the next LoadLoginProfiles preselects it.
                If result.Success AndAlso SessionManager.IsLoggedIn Then
                    If Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
                        LocalUiStateService.SetLastSuccessfulProfile(SessionManager.CurrentProfilePath)
                    End If

                    txtPopupPassword.Clear()
                    popupAccount.IsOpen = False
                    UpdateUserUI()
                Else
                    UpdateUserUI()
                End If
            Catch ex As Exception
                UpdateUserUI()
            Finally
                ' Runs on every path, including the early Return and swallowed exceptions, so the
                ' wait cursor is never left set.
                Mouse.OverrideCursor = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Can be called from outside the UI thread, for example after the wizard or another component
    ''' creates a profile. Invoke waits until the list and labels have been refreshed on the
    ''' dispatcher thread.
    ''' </summary>
    Public Sub RefreshLoginDisplay()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() RefreshLoginDisplay())
            Return
        End If
        LoadLoginProfiles()
        UpdateUserUI()
    End Sub

    ''' <summary>
    ''' Switches the account area between the logged-in and guest layouts. In both cases it ends by
    ''' syncing the tray menu, so every caller also keeps the tray status current.
    ''' </summary>
    Private Sub UpdateUserUI()
        If SessionManager.IsLoggedIn Then
            ' Shows the profile's user name when there is one, otherwise the generic logged-in
            ' label.
            If SessionManager.CurrentProfile IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfile.UserName) Then
                txtUser.Text = SessionManager.CurrentProfile.UserName
            Else
                txtUser.Text = "Angemeldet"
            End If

            btnLogin.Visibility = Visibility.Collapsed
            btnLogout.Visibility = Visibility.Visible

            lblProfile.Visibility = Visibility.Collapsed
            cmbProfiles.Visibility = Visibility.Collapsed
            lblPassword.Visibility = Visibility.Collapsed
            txtPopupPassword.Visibility = Visibility.Collapsed

            txtAccountPopupTitle.Text = "Profil aktiv"
            txtLoginHint.Text = "Angemeldet und bereit."
            ' The logged-in status dot uses the same RGB value as the success state in
            ' SetLoginSuccessUi. The guest branch below uses a different fixed value.
            statusDot.Fill = New SolidColorBrush(Color.FromRgb(34, 197, 94))
        Else
            txtUser.Text = "Gast"
            txtAccountPopupTitle.Text = "Anmelden"
            btnLogin.Visibility = Visibility.Visible
            btnLogout.Visibility = Visibility.Collapsed

            lblProfile.Visibility = Visibility.Visible
            cmbProfiles.Visibility = Visibility.Visible
            lblPassword.Visibility = Visibility.Visible
            txtPopupPassword.Visibility = Visibility.Visible

            statusDot.Fill = New SolidColorBrush(Color.FromRgb(100, 116, 139))
            ' Repeats the no-profile hint from LoadLoginProfiles, because the logged-in branch
            ' replaces that text and logging out must restore it.
            If cmbProfiles IsNot Nothing AndAlso cmbProfiles.Items.Count = 0 Then
                txtLoginHint.Text = "Kein Profil vorhanden. Erstelle zuerst unter Zugriff & Identität ein Profil."
            Else
                txtLoginHint.Text = "Profil auswählen und anmelden."
            End If
        End If

        ' Does nothing until InitializeTray has created the icon.
        UpdateTrayMenu()
    End Sub

    ''' <summary>
    ''' Builds the notification-area icon and its context menu. Item order: title, status label,
    ''' restore, lock, stay logged in, exit, with separators between groups. The menu is only built
    ''' once.
    ''' </summary>
    Private Sub InitializeTray()
        If _trayIcon IsNot Nothing Then Return

        _trayMenu = New Forms.ContextMenuStrip()
        _trayMenu.Renderer = New HeimdallTrayRenderer()
        _trayMenu.BackColor = System.Drawing.Color.FromArgb(&H11, &H1B, &H2D)
        _trayMenu.ForeColor = System.Drawing.Color.FromArgb(&HE6, &HED, &HF7)
        _trayMenu.Font = New System.Drawing.Font("Segoe UI", 9.5F)
        _trayMenu.ShowCheckMargin = True
        _trayMenu.Padding = New Forms.Padding(5)

        Dim titleLabel As New Forms.ToolStripLabel("HEIMDALL")
        titleLabel.ForeColor = System.Drawing.Color.FromArgb(&H25, &HCF, &HFF)
        titleLabel.Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold)
        titleLabel.Margin = New Forms.Padding(6, 6, 6, 0)

        Dim profileLabel As New Forms.ToolStripLabel("Nicht angemeldet")
        profileLabel.ForeColor = System.Drawing.Color.FromArgb(&H9D, &HAE, &HC1)
        profileLabel.Font = New System.Drawing.Font("Segoe UI", 8.5F)
        profileLabel.Margin = New Forms.Padding(6, 0, 6, 6)
        ' Kept in a field because UpdateTrayMenu rewrites its text and colour as the login state
        ' changes.
        _trayStatusLabel = profileLabel

        _trayRestoreItem = New Forms.ToolStripMenuItem("Wiederherstellen")
        _trayLockItem = New Forms.ToolStripMenuItem("Sperren")
        ' CheckOnClick is off because TrayStay_Click sets Checked itself through UpdateTrayMenu,
        ' and only after the session service accepts the change.
        _trayStayItem = New Forms.ToolStripMenuItem("Angemeldet bleiben (temporär)") With {.CheckOnClick = False}
        _trayExitItem = New Forms.ToolStripMenuItem("Heimdall beenden")

        For Each item In New Forms.ToolStripMenuItem() {_trayRestoreItem, _trayLockItem, _trayStayItem, _trayExitItem}
            item.ForeColor = System.Drawing.Color.FromArgb(&HE6, &HED, &HF7)
            item.Padding = New Forms.Padding(8, 5, 8, 5)
        Next

        _trayMenu.Items.Add(titleLabel)
        _trayMenu.Items.Add(_trayStatusLabel)
        _trayMenu.Items.Add(New Forms.ToolStripSeparator())
        _trayMenu.Items.Add(_trayRestoreItem)
        _trayMenu.Items.Add(New Forms.ToolStripSeparator())
        _trayMenu.Items.Add(_trayLockItem)
        _trayMenu.Items.Add(_trayStayItem)
        _trayMenu.Items.Add(New Forms.ToolStripSeparator())
        _trayMenu.Items.Add(_trayExitItem)

        AddHandler _trayRestoreItem.Click, AddressOf TrayRestore_Click
        AddHandler _trayLockItem.Click, AddressOf TrayLock_Click
        AddHandler _trayStayItem.Click, AddressOf TrayStay_Click
        AddHandler _trayExitItem.Click, AddressOf TrayExit_Click
        AddHandler _trayMenu.Opening, AddressOf TrayMenu_Opening

        ' Uses the executable's own icon when it can be read. Any failure is ignored and the
        ' shield icon below is used instead.
        Try
            _trayOwnedIcon = System.Drawing.Icon.ExtractAssociatedIcon(Process.GetCurrentProcess().MainModule.FileName)
        Catch ex As Exception
            ' Fehlerbehandlung ohne Debug-Ausgabe.
        End Try

        ' Setting Visible to True shows the icon at once. It stays shown until OnClosed hides and
        ' disposes it.
        _trayIcon = New Forms.NotifyIcon With {
            .Icon = If(_trayOwnedIcon, System.Drawing.SystemIcons.Shield),
            .Text = "Heimdall",
            .ContextMenuStrip = _trayMenu,
            .Visible = True
        }
        AddHandler _trayIcon.MouseDoubleClick, AddressOf TrayIcon_DoubleClick

        ' Applies the current login state to the new menu, because the label was created with the
        ' logged-out text.
        UpdateTrayMenu()
    End Sub

    ''' <summary>
    ''' Mirrors the session into the tray. Lock needs a login. Stay logged in also needs the timeout
    ''' service, and its check mark shows the service's temporary flag.
    ''' </summary>
    Private Sub UpdateTrayMenu()
        If _trayIcon Is Nothing Then Return

        Dim loggedIn = SessionManager.IsLoggedIn
        _trayLockItem.Enabled = loggedIn
        _trayStayItem.Enabled = loggedIn AndAlso _sessionTimeout IsNot Nothing
        _trayStayItem.Checked = _sessionTimeout IsNot Nothing AndAlso _sessionTimeout.TemporaryStayLoggedIn
        _trayIcon.Text = If(loggedIn, "Heimdall - Profil angemeldet", "Heimdall - abgemeldet")
        _trayStatusLabel.Text = If(loggedIn, "Profil angemeldet", "Nicht angemeldet")
        _trayStatusLabel.ForeColor = If(loggedIn, System.Drawing.Color.FromArgb(&H7B, &HD5, &HAB), System.Drawing.Color.FromArgb(&H9D, &HAE, &HC1))
    End Sub

    ''' <summary>
    ''' Refreshes the menu just before it opens, so the items reflect the state even if the session
    ''' changed without going through UpdateUserUI. Invoke is used if the event arrives off the
    ''' dispatcher thread.
    ''' </summary>
    Private Sub TrayMenu_Opening(sender As Object, e As CancelEventArgs)
        If Dispatcher.CheckAccess() Then
            UpdateTrayMenu()
        Else
            Dispatcher.Invoke(Sub() UpdateTrayMenu())
        End If
    End Sub

    ''' <summary>
    ''' Only a left double-click restores. The work is queued on the dispatcher rather than run
    ''' inside the tray's mouse handling.
    ''' </summary>
    Private Sub TrayIcon_DoubleClick(sender As Object, e As Forms.MouseEventArgs)
        If e.Button = Forms.MouseButtons.Left Then
            Dispatcher.BeginInvoke(New Action(AddressOf RestoreFromTray))
        End If
    End Sub

    Private Sub TrayRestore_Click(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(New Action(AddressOf RestoreFromTray))
    End Sub

    ''' <summary>
    ''' Lock is the same as a manual logout.
    ''' </summary>
    Private Sub TrayLock_Click(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(New Action(Sub()
                                              ' When a critical operation is running,
                                              ' btnLogout_Click refuses and shows a warning, so
                                              ' the window is restored first to make that warning
                                              ' visible.
                                              If HeimdallOperationService.IsCriticalOperationActive Then
                                                  RestoreFromTray()
                                              End If

                                              If SessionManager.IsLoggedIn Then
                                                  btnLogout_Click(Me, New RoutedEventArgs())
                                              End If
                                              UpdateTrayMenu()
                                          End Sub))
    End Sub

    ''' <summary>
    ''' Flips the temporary stay-logged-in flag. SetTemporaryStayLoggedIn returns False when it
    ''' refuses, and the window is then restored so the warning appears in front of the user.
    ''' </summary>
    Private Sub TrayStay_Click(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If _sessionTimeout IsNot Nothing AndAlso SessionManager.IsLoggedIn Then
                                                  Dim enabled = Not _sessionTimeout.TemporaryStayLoggedIn
                                                  If Not _sessionTimeout.SetTemporaryStayLoggedIn(enabled) Then
                                                      RestoreFromTray()
                                                      HeimdallDialogService.ShowWarning("Sitzung", "Die Sitzung kann gerade nicht verlängert werden.", Nothing)
                                                  End If
                                                  UpdateTrayMenu()
                                              End If
                                          End Sub))
    End Sub

    ''' <summary>
    ''' Restores before closing, so a warning from OnClosing (a critical operation is running and
    ''' the close is cancelled) appears over a visible window.
    ''' </summary>
    Private Sub TrayExit_Click(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(New Action(Sub()
                                              RestoreFromTray()
                                              Close()
                                          End Sub))
    End Sub

    ''' <summary>
    ''' Undoes the hide-to-tray done in MainWindow_StateChanged: shows the window, puts it back in
    ''' the taskbar and returns it to the last non-minimized state.
    ''' </summary>
    Private Sub RestoreFromTray()
        Show()
        ShowInTaskbar = True
        WindowState = _restoreWindowState
        Activate()
        UpdateMaximizeRestoreIcon()
    End Sub

    ''' <summary>
    ''' Bringt das bereits laufende Hauptfenster in den Vordergrund, wenn ein zweiter Start abgefangen wurde.
    ''' </summary>
    Friend Sub RestoreFromSecondInstance()
        If Dispatcher.CheckAccess() Then
            RestoreFromTray()

            ' Briefly making the window topmost pushes it in front of other applications' windows
            ' when it is activated. The previous Topmost value is then put back, so the setting
            ' does not stay on.
            Dim wasTopmost = Topmost
            Topmost = True
            Activate()
            Topmost = wasTopmost
            Focus()
            Return
        End If

        ' Calls from other threads are re-queued onto the dispatcher, and the method runs again
        ' there.
        Dispatcher.BeginInvoke(New Action(AddressOf RestoreFromSecondInstance))
    End Sub

    ''' <summary>
    ''' Sets both title text blocks and the page help state. Pages called without a help path hide
    ''' and disable the help button.
    ''' </summary>
    Private Sub SetWindowTitle(title As String, Optional pageHelpPath As String = Nothing)
        txtTitel.Text = title
        txtWindowTitle.Text = title
        If String.IsNullOrWhiteSpace(pageHelpPath) Then
            _currentPageHelpPath = Nothing
        Else
            ' The path is trimmed before storing, so surrounding spaces never reach
            ' PageHelpSlider.ShowHelp.
            _currentPageHelpPath = pageHelpPath.Trim()
        End If

        ' The tooltip and the automation name are both set, so screen readers announce the same
        ' page-specific help label that sighted users see.
        If btnPageHelp IsNot Nothing Then
            Dim hasHelp = Not String.IsNullOrWhiteSpace(_currentPageHelpPath)
            btnPageHelp.Visibility = If(hasHelp, Visibility.Visible, Visibility.Collapsed)
            btnPageHelp.IsEnabled = hasHelp

            If hasHelp Then
                btnPageHelp.ToolTip = "Schritt-für-Schritt-Hilfe zu " & title
                Automation.AutomationProperties.SetName(btnPageHelp, "Schritt-für-Schritt-Hilfe zu " & title)
            Else
                btnPageHelp.ToolTip = "Für diese Seite ist noch keine Hilfe hinterlegt."
                Automation.AutomationProperties.SetName(btnPageHelp, "Hilfe zu dieser Seite")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the current page has no help path.
    ''' </summary>
    Private Sub btnPageHelp_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(_currentPageHelpPath) OrElse PageHelpSlider Is Nothing Then Return
        PageHelpSlider.ShowHelp(_currentPageHelpPath)
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the help button when the slider closes, but only if the button is
    ''' still shown.
    ''' </summary>
    Private Sub PageHelpSlider_Closed(sender As Object, e As EventArgs)
        If btnPageHelp IsNot Nothing AndAlso btnPageHelp.Visibility = Visibility.Visible Then
            btnPageHelp.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Clears the "Active" Tag on every sidebar button. Each Setze… method calls this first, so at
    ''' most one group header and one sub-button are marked at a time. A new navigation button must
    ''' be added here, or it will stay marked.
    ''' </summary>
    Private Sub SetzeNavigationZurueck()
        btnDashboard.Tag = Nothing

        btnEncryptView.Tag = Nothing
        btnEncryptSubEncrypt.Tag = Nothing
        btnEncryptSubDecrypt.Tag = Nothing
        btnArchiveWork.Tag = Nothing
        btnBrowseFiles.Tag = Nothing
        btnFileInformation.Tag = Nothing
        btnRewrapFile.Tag = Nothing
        btnRewrapArchive.Tag = Nothing

        btnPasswordTools.Tag = Nothing
        btnPasswordCreate.Tag = Nothing
        btnPasswordManager.Tag = Nothing
        btnPasswordAnalysis.Tag = Nothing

        btnUtils.Tag = Nothing
        btnUtilsNotes.Tag = Nothing
        btnUtilsUrls.Tag = Nothing
        btnUtilsTextEncryption.Tag = Nothing

        btnAccessIdentity.Tag = Nothing
        btnUsbKey.Tag = Nothing
        btnEditDeviceKey.Tag = Nothing
        btnCreateProfile.Tag = Nothing
        btnProfilePasswordChange.Tag = Nothing

        btnSettings.Tag = Nothing
        btnSettingsStorageSync.Tag = Nothing
        btnSettingsPasswordManager.Tag = Nothing
        btnSettingsNotes.Tag = Nothing
        btnSettingsUrls.Tag = Nothing
        btnSettingsQuickKeys.Tag = Nothing
        btnSettingsQuickCrypt.Tag = Nothing
        btnSettingsHeimdall.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Marks a single top-level button, such as the dashboard. Nothing clears only the marks.
    ''' </summary>
    Private Sub SetzeAktivenButton(btn As Button)
        SetzeNavigationZurueck()

        If btn IsNot Nothing Then btn.Tag = "Active"
    End Sub

    ''' <summary>
    ''' Marks the encryption header together with the chosen sub-button, so the group still shows as
    ''' active while one of its pages is open.
    ''' </summary>
    Private Sub SetzeAktiveVerschluesselung(btnSub As Button)
        SetzeNavigationZurueck()

        btnEncryptView.Tag = "Active"
        If btnSub IsNot Nothing Then btnSub.Tag = "Active"
    End Sub

    ''' <summary>
    ''' Header clicks toggle the group. Sub-item clicks call Expand directly, so the group stays
    ''' open.
    ''' </summary>
    Private Sub ToggleEncryptSubMenu()
        If _isEncryptSubMenuOpen Then
            CollapseEncryptSubMenu()
        Else
            ExpandEncryptSubMenu()
        End If
    End Sub

    ''' <summary>
    ''' Closes the other groups before opening this one, so only one sub-menu is expanded at a time.
    ''' </summary>
    Private Sub ExpandEncryptSubMenu()
        CollapseOtherSubMenus(SidebarSubMenu.Encryption)
        _isEncryptSubMenuOpen = True
        AnimateEncryptSubMenu(EncryptSubMenuExpandedHeight, 1.0, 0.0)
    End Sub

    ''' <summary>
    ''' The flag is cleared before animating, so CollapseOtherSubMenus will not try to close this
    ''' group again while the animation runs.
    ''' </summary>
    Private Sub CollapseEncryptSubMenu()
        _isEncryptSubMenuOpen = False
        AnimateEncryptSubMenu(0.0, 0.0, -8.0)
    End Sub

    ''' <summary>
    ''' Animates height, opacity and vertical offset together over 220 ms. Each animation only sets
    ''' To, so it starts from the current animated value, and a toggle during a running animation
    ''' reverses smoothly. The final value is held until the next animation.
    ''' </summary>
    Private Sub AnimateEncryptSubMenu(targetHeight As Double, targetOpacity As Double, targetY As Double)
        ' The same 220 ms timing and cubic ease-out are used in all five Animate methods, so the
        ' groups open and close the same way.
        Dim duration As New Duration(TimeSpan.FromMilliseconds(220))
        Dim easing As New CubicEase With {.EasingMode = EasingMode.EaseOut}

        Dim heightAnim As New DoubleAnimation With {.To = targetHeight, .Duration = duration, .EasingFunction = easing}
        ' Opacity has no easing function and fades in a straight line, while height and offset
        ' ease out.
        Dim opacityAnim As New DoubleAnimation With {.To = targetOpacity, .Duration = duration}
        Dim yAnim As New DoubleAnimation With {.To = targetY, .Duration = duration, .EasingFunction = easing}

        ' BeginAnimation replaces any animation already running on the same property, so a quick
        ' second click takes over the first without waiting for it to finish.
        EncryptSubMenuHost.BeginAnimation(FrameworkElement.HeightProperty, heightAnim)
        EncryptSubMenuHost.BeginAnimation(OpacityProperty, opacityAnim)
        EncryptSubMenuTransform.BeginAnimation(TranslateTransform.YProperty, yAnim)
    End Sub

    ''' <summary>
    ''' Same toggle, expand and collapse scheme as the encryption group, applied to the password
    ''' tools hosts.
    ''' </summary>
    Private Sub TogglePasswordToolsSubMenu()
        If _isPasswordToolsSubMenuOpen Then
            CollapsePasswordToolsSubMenu()
        Else
            ExpandPasswordToolsSubMenu()
        End If
    End Sub

    Private Sub ExpandPasswordToolsSubMenu()
        CollapseOtherSubMenus(SidebarSubMenu.PasswordTools)
        _isPasswordToolsSubMenuOpen = True
        AnimatePasswordToolsSubMenu(PasswordToolsSubMenuExpandedHeight, 1.0, 0.0)
    End Sub

    Private Sub CollapsePasswordToolsSubMenu()
        _isPasswordToolsSubMenuOpen = False
        AnimatePasswordToolsSubMenu(0.0, 0.0, -8.0)
    End Sub

    Private Sub AnimatePasswordToolsSubMenu(targetHeight As Double, targetOpacity As Double, targetY As Double)
        Dim duration As New Duration(TimeSpan.FromMilliseconds(220))
        Dim easing As New CubicEase With {.EasingMode = EasingMode.EaseOut}

        Dim heightAnim As New DoubleAnimation With {.To = targetHeight, .Duration = duration, .EasingFunction = easing}
        Dim opacityAnim As New DoubleAnimation With {.To = targetOpacity, .Duration = duration}
        Dim yAnim As New DoubleAnimation With {.To = targetY, .Duration = duration, .EasingFunction = easing}

        PasswordToolsSubMenuHost.BeginAnimation(FrameworkElement.HeightProperty, heightAnim)
        PasswordToolsSubMenuHost.BeginAnimation(OpacityProperty, opacityAnim)
        PasswordToolsSubMenuTransform.BeginAnimation(TranslateTransform.YProperty, yAnim)
    End Sub

    ''' <summary>
    ''' Same scheme for the utilities group.
    ''' </summary>
    Private Sub ToggleUtilsSubMenu()
        If _isUtilsSubMenuOpen Then
            CollapseUtilsSubMenu()
        Else
            ExpandUtilsSubMenu()
        End If
    End Sub

    Private Sub ExpandUtilsSubMenu()
        CollapseOtherSubMenus(SidebarSubMenu.Utils)
        _isUtilsSubMenuOpen = True
        AnimateUtilsSubMenu(UtilsSubMenuExpandedHeight, 1.0, 0.0)
    End Sub

    Private Sub CollapseUtilsSubMenu()
        _isUtilsSubMenuOpen = False
        AnimateUtilsSubMenu(0.0, 0.0, -8.0)
    End Sub

    Private Sub AnimateUtilsSubMenu(targetHeight As Double, targetOpacity As Double, targetY As Double)
        Dim duration As New Duration(TimeSpan.FromMilliseconds(220))
        Dim easing As New CubicEase With {.EasingMode = EasingMode.EaseOut}

        Dim heightAnim As New DoubleAnimation With {.To = targetHeight, .Duration = duration, .EasingFunction = easing}
        Dim opacityAnim As New DoubleAnimation With {.To = targetOpacity, .Duration = duration}
        Dim yAnim As New DoubleAnimation With {.To = targetY, .Duration = duration, .EasingFunction = easing}

        UtilsSubMenuHost.BeginAnimation(FrameworkElement.HeightProperty, heightAnim)
        UtilsSubMenuHost.BeginAnimation(OpacityProperty, opacityAnim)
        UtilsSubMenuTransform.BeginAnimation(TranslateTransform.YProperty, yAnim)
    End Sub

    ''' <summary>
    ''' Same scheme for the access and identity group.
    ''' </summary>
    Private Sub ToggleAccessIdentitySubMenu()
        If _isAccessIdentitySubMenuOpen Then
            CollapseAccessIdentitySubMenu()
        Else
            ExpandAccessIdentitySubMenu()
        End If
    End Sub
    Private Sub ExpandAccessIdentitySubMenu()
        CollapseOtherSubMenus(SidebarSubMenu.AccessIdentity)
        _isAccessIdentitySubMenuOpen = True
        AnimateAccessIdentitySubMenu(AccessIdentitySubMenuExpandedHeight, 1.0, 0.0)
    End Sub
    Private Sub CollapseAccessIdentitySubMenu()
        _isAccessIdentitySubMenuOpen = False
        AnimateAccessIdentitySubMenu(0.0, 0.0, -8.0)
    End Sub
    Private Sub AnimateAccessIdentitySubMenu(targetHeight As Double, targetOpacity As Double, targetY As Double)
        Dim duration As New Duration(TimeSpan.FromMilliseconds(220))
        Dim easing As New CubicEase With {.EasingMode = EasingMode.EaseOut}

        Dim heightAnim As New DoubleAnimation With {.To = targetHeight, .Duration = duration, .EasingFunction = easing}
        Dim opacityAnim As New DoubleAnimation With {.To = targetOpacity, .Duration = duration}
        Dim yAnim As New DoubleAnimation With {.To = targetY, .Duration = duration, .EasingFunction = easing}

        AccessIdentitySubMenuHost.BeginAnimation(FrameworkElement.HeightProperty, heightAnim)
        AccessIdentitySubMenuHost.BeginAnimation(OpacityProperty, opacityAnim)
        AccessIdentitySubMenuTransform.BeginAnimation(TranslateTransform.YProperty, yAnim)
    End Sub
    ''' <summary>
    ''' Marks the access and identity header plus the chosen sub-button.
    ''' </summary>
    Private Sub SetzeAktiveZugriffIdentitaet(btnSub As Button)
        SetzeNavigationZurueck()
        btnAccessIdentity.Tag = "Active"
        If btnSub IsNot Nothing Then btnSub.Tag = "Active"
    End Sub

    ''' <summary>
    ''' Marks the password tools header plus the chosen sub-button.
    ''' </summary>
    Private Sub SetzeAktivePasswortWerkzeuge(btnSub As Button)
        SetzeNavigationZurueck()

        btnPasswordTools.Tag = "Active"
        If btnSub IsNot Nothing Then btnSub.Tag = "Active"
    End Sub

    ''' <summary>
    ''' Marks the utilities header plus the chosen sub-button.
    ''' </summary>
    Private Sub SetzeAktiveUtils(btnSub As Button)
        SetzeNavigationZurueck()

        btnUtils.Tag = "Active"
        If btnSub IsNot Nothing Then btnSub.Tag = "Active"
    End Sub
    ''' <summary>
    ''' Same scheme for the settings group.
    ''' </summary>
    Private Sub ToggleSettingsSubMenu()
        If _isSettingsSubMenuOpen Then
            CollapseSettingsSubMenu()
        Else
            ExpandSettingsSubMenu()
        End If
    End Sub

    Private Sub ExpandSettingsSubMenu()
        CollapseOtherSubMenus(SidebarSubMenu.Settings)
        _isSettingsSubMenuOpen = True
        AnimateSettingsSubMenu(SettingsSubMenuExpandedHeight, 1.0, 0.0)
    End Sub

    Private Sub CollapseSettingsSubMenu()
        _isSettingsSubMenuOpen = False
        AnimateSettingsSubMenu(0.0, 0.0, -8.0)
    End Sub

    Private Sub AnimateSettingsSubMenu(targetHeight As Double, targetOpacity As Double, targetY As Double)
        Dim duration As New Duration(TimeSpan.FromMilliseconds(220))
        Dim easing As New CubicEase With {.EasingMode = EasingMode.EaseOut}

        Dim heightAnim As New DoubleAnimation With {.To = targetHeight, .Duration = duration, .EasingFunction = easing}
        Dim opacityAnim As New DoubleAnimation With {.To = targetOpacity, .Duration = duration}
        Dim yAnim As New DoubleAnimation With {.To = targetY, .Duration = duration, .EasingFunction = easing}

        SettingsSubMenuHost.BeginAnimation(FrameworkElement.HeightProperty, heightAnim)
        SettingsSubMenuHost.BeginAnimation(OpacityProperty, opacityAnim)
        SettingsSubMenuTransform.BeginAnimation(TranslateTransform.YProperty, yAnim)
    End Sub
    ''' <summary>
    ''' Marks the settings header plus the chosen sub-button.
    ''' </summary>
    Private Sub SetzeAktiveSettings(btnSub As Button)
        SetzeNavigationZurueck()

        btnSettings.Tag = "Active"
        If btnSub IsNot Nothing Then btnSub.Tag = "Active"
    End Sub

    '-----------------------------------------------------------
    '                  PH: Dashboard oder einzelne Platzhalterseite
    '-----------------------------------------------------------
    Private Function BuildPlaceholderView(title As String, infoText As String) As Border
        ' Builds a simple card with a title and wrapped body text from theme brushes. FindResource
        ' throws if one of these resource keys is missing, so the brush names must exist in the
        ' window's resources.
        Dim titleText As New TextBlock With {
            .Text = title,
            .FontSize = 24,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = CType(FindResource("BrushTextPrimary"), Brush)
        }

        Dim bodyText As New TextBlock With {
            .Text = infoText,
            .Margin = New Thickness(0, 10, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = CType(FindResource("BrushTextSecondary"), Brush),
            .FontSize = 14
        }

        Dim contentPanel As New StackPanel
        contentPanel.Children.Add(titleText)
        contentPanel.Children.Add(bodyText)

        Dim card As New Border With {
            .Padding = New Thickness(24),
            .CornerRadius = New CornerRadius(16),
            .Background = CType(FindResource("BrushSurfaceCard"), Brush),
            .BorderBrush = CType(FindResource("BrushBorderSecondary"), Brush),
            .BorderThickness = New Thickness(1),
            .Child = contentPanel
        }

        Return card
    End Function

    ''' <summary>
    ''' Lets dashboard tiles open a page by a text id. It calls the same click handler as the
    ''' sidebar button, so login checks, sub-menu expansion and active marking all behave as if the
    ''' user had clicked.
    ''' </summary>
    Public Sub NavigateFromDashboardQuickAccess(actionId As String)
        If String.IsNullOrWhiteSpace(actionId) Then Return

        ' A real ClickEvent argument plus the real button as sender lets handlers that inspect
        ' either one see what a genuine click would give them.
        Dim fakeEventArgs As New RoutedEventArgs(Primitives.ButtonBase.ClickEvent)

        ' Ids are trimmed and lowercased first, so " Encrypt-File " reaches the "encrypt-file"
        ' case. An id that matches no case does nothing.
        Select Case actionId.Trim().ToLowerInvariant()
            Case "encrypt-file"
                btnEncryptSubEncrypt_Click(btnEncryptSubEncrypt, fakeEventArgs)

            Case "decrypt-file"
                btnEncryptSubDecrypt_Click(btnEncryptSubDecrypt, fakeEventArgs)

            Case "archive"
                btnArchiveWork_Click(btnArchiveWork, fakeEventArgs)

            Case "browse-files"
                btnBrowseFiles_Click(btnBrowseFiles, fakeEventArgs)

            Case "file-information"
                btnFileInformation_Click(btnFileInformation, fakeEventArgs)

            Case "rewrap-file"
                btnRewrapFile_Click(btnRewrapFile, fakeEventArgs)

            Case "rewrap-archive"
                btnRewrapArchive_Click(btnRewrapArchive, fakeEventArgs)

            Case "password-create"
                btnPasswordCreate_Click(btnPasswordCreate, fakeEventArgs)

            Case "password-manager"
                btnPasswordManager_Click(btnPasswordManager, fakeEventArgs)

            Case "password-analysis"
                btnPasswordAnalysis_Click(btnPasswordAnalysis, fakeEventArgs)

            Case "notes"
                btnUtilsNotes_Click(btnUtilsNotes, fakeEventArgs)

            Case "urls"
                btnUtilsUrls_Click(btnUtilsUrls, fakeEventArgs)

            Case "text-encryption"
                btnUtilsTextEncryption_Click(btnUtilsTextEncryption, fakeEventArgs)

            Case "usb-key"
                btnUsbKey_Click(btnUsbKey, fakeEventArgs)

            Case "device-key"
                btnEditDeviceKey_Click(btnEditDeviceKey, fakeEventArgs)

            Case "profiles"
                btnCreateProfile_Click(btnCreateProfile, fakeEventArgs)

            Case "profile-password"
                btnProfilePasswordChange_Click(btnProfilePasswordChange, fakeEventArgs)

            ' "usb-manage" and "usb-key" open the same page.
            Case "usb-manage"
                btnUsbKey_Click(btnUsbKey, fakeEventArgs)

            Case "settings-storage"
                btnSettingsStorageSync_Click(btnSettingsStorageSync, fakeEventArgs)

            ' The session lock and automatic logout settings live on the Heimdall settings page.
            Case "settings-security"
                btnSettingsHeimdall_Click(btnSettingsHeimdall, fakeEventArgs)

            Case "settings-password-manager"
                btnSettingsPasswordManager_Click(btnSettingsPasswordManager, fakeEventArgs)

            Case "settings-notes"
                btnSettingsNotes_Click(btnSettingsNotes, fakeEventArgs)

            Case "settings-urls"
                btnSettingsUrls_Click(btnSettingsUrls, fakeEventArgs)

            Case "settings-quickkeys"
                btnSettingsQuickKeys_Click(btnSettingsQuickKeys, fakeEventArgs)

            Case "settings-quickcrypt"
                btnSettingsQuickCrypt_Click(btnSettingsQuickCrypt, fakeEventArgs)

            Case "settings-heimdall"
                btnSettingsHeimdall_Click(btnSettingsHeimdall, fakeEventArgs)

        End Select
    End Sub

    ''' <summary>
    ''' The dashboard is the only page that collapses every group.
    ''' </summary>
    Private Sub btnDashboard_Click(sender As Object, e As RoutedEventArgs)
        CollapseAllSubMenus()
        SetzeAktivenButton(btnDashboard)
        SetWindowTitle("Dashboard", "Dashboard/DashboardBenutzen.json")
        MainContent.Content = New UsbDashboardView()
    End Sub

    ''' <summary>
    ''' A header click toggles the group but always shows the overview page and marks only the
    ''' header. Without a help path, the help button is hidden. SetzeNavigationZurueck runs after
    ''' the toggle, so it also clears any sub-button that was marked.
    ''' </summary>
    Private Sub btnEncryptView_Click(sender As Object, e As RoutedEventArgs)
        ToggleEncryptSubMenu()
        SetzeNavigationZurueck()
        btnEncryptView.Tag = "Active"
        SetWindowTitle("Verschlüsselung")
        MainContent.Content = New EncryptionInfoView()
    End Sub

    ''' <summary>
    ''' Sub-item handlers call Expand instead of Toggle, so the group opens if it was closed (for
    ''' example when reached from the dashboard) and stays open if it was already open.
    ''' </summary>
    Private Sub btnEncryptSubEncrypt_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnEncryptSubEncrypt)
        SetWindowTitle("Daten verschlüsseln", "Encrypt/DateiVerschluesseln.json")
        MainContent.Content = New EncryptView()
    End Sub

    Private Sub btnEncryptSubDecrypt_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnEncryptSubDecrypt)
        SetWindowTitle("Daten entschlüsseln", "Decrypt/DateiEntschluesseln.json")
        MainContent.Content = New DecryptView()
    End Sub

    Private Sub btnArchiveWork_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnArchiveWork)
        SetWindowTitle("Archive verarbeiten", "Archive/ArchivVerarbeiten.json")
        MainContent.Content = New ArchiveScannerView()
    End Sub

    Private Sub btnBrowseFiles_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnBrowseFiles)
        SetWindowTitle("Dateien durchsuchen", "FileBrowser/DateienDurchsuchen.json")
        MainContent.Content = New FileBrowserView()
    End Sub

    Private Sub btnFileInformation_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnFileInformation)
        SetWindowTitle("Dateiinformationen anzeigen", "FileInformation/DateiinformationenAnzeigen.json")
        MainContent.Content = New FileInformationView()
    End Sub

    Private Sub btnPasswordTools_Click(sender As Object, e As RoutedEventArgs)
        TogglePasswordToolsSubMenu()
        SetzeNavigationZurueck()
        btnPasswordTools.Tag = "Active"
        SetWindowTitle("Passwort-Werkzeuge")
        MainContent.Content = New PasswordToolsInfoView()
    End Sub

    Private Sub btnPasswordCreate_Click(sender As Object, e As RoutedEventArgs)
        ExpandPasswordToolsSubMenu()
        SetzeAktivePasswortWerkzeuge(btnPasswordCreate)
        SetWindowTitle("Passwort erstellen", "PasswordTools/PasswortErstellen.json")
        MainContent.Content = New PasswordToolsView()
    End Sub

    ''' <summary>
    ''' Three checks must pass before the password manager opens: a session, a loaded profile object
    ''' and a non-blank profile path. If any fails, a warning is shown and the current page stays.
    ''' </summary>
    Private Sub btnPasswordManager_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse
       SessionManager.CurrentProfile Is Nothing OrElse
       String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            HeimdallDialogService.ShowWarning(
            "Anmeldung erforderlich",
            "Der Passwortmanager kann nur mit einem geladenen und entsperrten Profil geöffnet werden. " &
            "Bitte wähle zuerst ein Profil aus und melde dich an.",
            Nothing
        )
            Return
        End If

        ' Created once on first use and then reused, even across later logins.
        If _passwordManagerView Is Nothing Then
            _passwordManagerView = New PasswordManagerView()
        End If

        ' The view decides whether it can serve the active profile. If it returns False, the
        ' sidebar, title and content stay as they were.
        If _passwordManagerView.EnsureReadyForActiveProfile() Then
            ExpandPasswordToolsSubMenu()
            SetzeAktivePasswortWerkzeuge(btnPasswordManager)
            SetWindowTitle("Passwort-Manager", "PasswordManager/PasswortManagerBenutzen.json")
            MainContent.Content = _passwordManagerView
        End If
    End Sub

    Private Sub btnPasswordAnalysis_Click(sender As Object, e As RoutedEventArgs)
        ExpandPasswordToolsSubMenu()
        SetzeAktivePasswortWerkzeuge(btnPasswordAnalysis)
        SetWindowTitle("Passwortanalyse", "PasswordAnalysis/Passwortanalyse.json")
        MainContent.Content = New PasswordAnalysisView()
    End Sub
    ''' <summary>
    ''' Gate for QuickCrypt pages. A running critical operation blocks every page that calls this,
    ''' while the login requirement can be turned off per page. The text encryption page passes
    ''' False, so it opens without a profile.
    ''' </summary>
    Private Function EnsureQuickCryptAvailable(Optional requireProfile As Boolean = True) As Boolean
        If HeimdallOperationService.IsCriticalOperationActive Then
            HeimdallDialogService.ShowWarning("Vorgang läuft", "Bitte den laufenden Vorgang abschließen lassen.", Nothing)
            Return False
        End If

        If requireProfile AndAlso Not SessionManager.IsLoggedIn Then
            HeimdallDialogService.ShowWarning("Anmeldung erforderlich", "Bitte mit einem Profil anmelden, um QuickCrypt zu verwenden.", Nothing)
            Return False
        End If

        Return True
    End Function
#Region "Sidebar Navigation Utils"
    ''' <summary>
    ''' Header for the utilities group. It shows the overview and marks only the header.
    ''' </summary>
    Private Sub btnUtils_Click(sender As Object, e As RoutedEventArgs)
        ToggleUtilsSubMenu()
        SetzeNavigationZurueck()

        btnUtils.Tag = "Active"
        SetWindowTitle("Utils")
        MainContent.Content = New UtilsInfoView()
    End Sub

    ''' <summary>
    ''' Uses the same three-part login check and cached-view pattern as the password manager.
    ''' </summary>
    Private Sub btnUtilsNotes_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse
           SessionManager.CurrentProfile Is Nothing OrElse
           String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            HeimdallDialogService.ShowWarning(
            "Anmeldung erforderlich",
            "Die sicheren Notizen können nur mit einem geladenen und entsperrten Profil geöffnet werden.",
            Nothing
        )
            Return
        End If

        If _notesView Is Nothing Then
            _notesView = New NotesView()
        End If

        If _notesView.EnsureReadyForActiveProfile() Then
            ExpandUtilsSubMenu()
            SetzeAktiveUtils(btnUtilsNotes)
            SetWindowTitle("Notizen", "Notes/NotizenBenutzen.json")
            MainContent.Content = _notesView
        End If
    End Sub

    ''' <summary>
    ''' Uses the same login check and cached-view pattern for the URL store.
    ''' </summary>
    Private Sub btnUtilsUrls_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse
           SessionManager.CurrentProfile Is Nothing OrElse
           String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            HeimdallDialogService.ShowWarning(
            "Anmeldung erforderlich",
            "Der URL-Speicher kann nur mit einem geladenen und entsperrten Profil geöffnet werden.",
            Nothing
        )
            Return
        End If

        If _urlView Is Nothing Then
            _urlView = New UrlView()
        End If

        If _urlView.EnsureReadyForActiveProfile() Then
            ExpandUtilsSubMenu()
            SetzeAktiveUtils(btnUtilsUrls)
            SetWindowTitle("URL-Speicher", "Url/UrlSpeicherBenutzen.json")
            MainContent.Content = _urlView
        End If
    End Sub

    ''' <summary>
    ''' Open to logged-out users but still blocked during a critical operation. A new QuickCryptView
    ''' is created each time.
    ''' </summary>
    Private Sub btnUtilsTextEncryption_Click(sender As Object, e As RoutedEventArgs)
        If EnsureQuickCryptAvailable(False) Then
            ExpandUtilsSubMenu()
            SetzeAktiveUtils(btnUtilsTextEncryption)
            SetWindowTitle("Text verschlüsseln", "QuickCrypt/QuickCryptBenutzen.json")
            MainContent.Content = New Heimdall.Views.QuickCryptView()
        End If
    End Sub
#End Region

#Region "Zugriff & Identität"
    ''' <summary>
    ''' Header for the access and identity group. It shows the overview and marks only the header.
    ''' </summary>
    Private Sub btnAccessIdentity_Click(sender As Object, e As RoutedEventArgs)
        ToggleAccessIdentitySubMenu()
        SetzeNavigationZurueck()
        btnAccessIdentity.Tag = "Active"
        SetWindowTitle("Zugriff & Identität")
        MainContent.Content = New AccessIdentityInfoView()
    End Sub

    ''' <summary>
    ''' The USB, device and profile pages need no login, because they are used to set up access
    ''' before a profile is unlocked.
    ''' </summary>
    Private Sub btnUsbKey_Click(sender As Object, e As RoutedEventArgs)
        ExpandAccessIdentitySubMenu()
        SetzeAktiveZugriffIdentitaet(btnUsbKey)
        SetWindowTitle("USB-Anmeldung", "UsbLogin/UsbAnmeldungBenutzen.json")
        MainContent.Content = New UsbSlotManagementView()
    End Sub

    Private Sub btnEditDeviceKey_Click(sender As Object, e As RoutedEventArgs)
        ExpandAccessIdentitySubMenu()
        SetzeAktiveZugriffIdentitaet(btnEditDeviceKey)
        SetWindowTitle("Geräte-Anmeldung verwalten", "DeviceLogin/GeraeteAnmeldungBenutzen.json")
        MainContent.Content = New DeviceLoginView()
    End Sub

    Private Sub btnCreateProfile_Click(sender As Object, e As RoutedEventArgs)
        ExpandAccessIdentitySubMenu()
        SetzeAktiveZugriffIdentitaet(btnCreateProfile)
        SetWindowTitle("Profile verwalten", "Profiles/ProfileVerwalten.json")
        MainContent.Content = New RegisterView()
    End Sub

    ''' <summary>
    ''' Changing the profile password needs an unlocked profile and uses the same three-part check
    ''' as the cached views, but it builds a new page each time.
    ''' </summary>
    Private Sub btnProfilePasswordChange_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse
       SessionManager.CurrentProfile Is Nothing OrElse
       String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then

            HeimdallDialogService.ShowWarning(
            "Anmeldung erforderlich",
            "Das Profil-Passwort kann nur bei einem geladenen und entsperrten Profil geändert werden.",
            Nothing
        )
            Return
        End If

        ExpandAccessIdentitySubMenu()
        SetzeAktiveZugriffIdentitaet(btnProfilePasswordChange)
        SetWindowTitle("Profil-Passwort ändern", "ProfilePasswordChange/ProfilpasswortAendern.json")
        MainContent.Content = New ProfilePasswordChangeView()
    End Sub

#End Region

#Region "Einstellungen"
    ''' <summary>
    ''' Header for the settings group. It shows the overview and marks only the header.
    ''' </summary>
    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs)
        ToggleSettingsSubMenu()
        SetzeNavigationZurueck()

        btnSettings.Tag = "Active"
        SetWindowTitle("Einstellungen")
        MainContent.Content = New SettingsInfoView()
    End Sub
    ''' <summary>
    ''' Shared login check for the profile-bound settings pages. It uses the same three conditions
    ''' as the other guarded pages and shows a settings-specific warning.
    ''' </summary>
    Private Function EnsureLoggedInForSettings() As Boolean
        If Not SessionManager.IsLoggedIn OrElse SessionManager.CurrentProfile Is Nothing OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            HeimdallDialogService.ShowWarning(
                "Anmeldung erforderlich",
                "Die Einstellungen können nur mit einem geladenen und entsperrten Profil geöffnet werden.",
                Nothing)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' These settings pages return before touching the sidebar when no profile is unlocked, so the
    ''' menu and current page stay as they were.
    ''' </summary>
    Private Sub btnSettingsStorageSync_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureLoggedInForSettings() Then Return

        ExpandSettingsSubMenu()
        SetzeAktiveSettings(btnSettingsStorageSync)
        SetWindowTitle("Speicherorte", "Settings/Storage/SpeicherorteUndOnline.json")
        MainContent.Content = New SettingsView()
    End Sub

    Private Sub btnSettingsPasswordManager_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureLoggedInForSettings() Then Return

        ExpandSettingsSubMenu()
        SetzeAktiveSettings(btnSettingsPasswordManager)
        SetWindowTitle("Passwortmanager-Einstellungen", "Settings/PasswordManager/PasswortmanagerEinstellungen.json")
        MainContent.Content = New PasswordManagerSettingsView()
    End Sub

    Private Sub btnSettingsNotes_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureLoggedInForSettings() Then Return

        ExpandSettingsSubMenu()
        SetzeAktiveSettings(btnSettingsNotes)
        SetWindowTitle("Notizen-Einstellungen", "Settings/Notes/NotizenEinstellungen.json")
        MainContent.Content = New NotesSettingsView()
    End Sub

    Private Sub btnSettingsUrls_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureLoggedInForSettings() Then Return

        ExpandSettingsSubMenu()
        SetzeAktiveSettings(btnSettingsUrls)
        SetWindowTitle("URL-Speicher-Einstellungen", "Settings/Url/UrlSpeicherEinstellungen.json")
        MainContent.Content = New UrlSettingsView()
    End Sub

    ''' <summary>
    ''' QuickKeys and QuickCrypt settings go through EnsureQuickCryptAvailable with the profile
    ''' required, so they are blocked both when logged out and during a critical operation.
    ''' </summary>
    Private Sub btnSettingsQuickKeys_Click(sender As Object, e As RoutedEventArgs)
        If EnsureQuickCryptAvailable(True) Then
            ExpandSettingsSubMenu()
            SetzeAktiveSettings(btnSettingsQuickKeys)
            SetWindowTitle("QuickKeys", "Settings/QuickKeys/QuickKeysVerwalten.json")
            MainContent.Content = New QuickKeyManagementView()
        End If
    End Sub

    Private Sub btnSettingsQuickCrypt_Click(sender As Object, e As RoutedEventArgs)
        If EnsureQuickCryptAvailable(True) Then
            ExpandSettingsSubMenu()
            SetzeAktiveSettings(btnSettingsQuickCrypt)
            SetWindowTitle("QuickCrypt", "Settings/QuickCrypt/QuickCryptEinstellungen.json")
            MainContent.Content = New QuickCryptSettingsView()
        End If
    End Sub

    ''' <summary>
    ''' The Heimdall settings page has no login or operation check, so it is reachable while logged
    ''' out. The dashboard's "settings-security" id also leads here.
    ''' </summary>
    Private Sub btnSettingsHeimdall_Click(sender As Object, e As RoutedEventArgs)
        ExpandSettingsSubMenu()
        SetzeAktiveSettings(btnSettingsHeimdall)
        SetWindowTitle("Heimdall", "Settings/Heimdall/HeimdallEinstellungen.json")
        MainContent.Content = New HeimdallSettingsView()
    End Sub

#End Region

#Region "Login Popup UI States"
    ''' <summary>
    ''' Locks the popup while a login is checked: inputs are disabled, the busy panel and status dot
    ''' share one RGB value, and the wait cursor is set. Disabling btnLogin also stops the Enter key
    ''' from starting a second attempt.
    ''' </summary>
    Private Sub SetLoginBusyUi()
        txtAccountPopupTitle.Text = "Anmelden"

        cmbProfiles.IsEnabled = False
        txtPopupPassword.IsEnabled = False
        btnLogin.IsEnabled = False

        btnLogin.Content = "Bitte warten …"

        loginBusyPanel.Visibility = Visibility.Visible
        loginBusyPanel.Background = New SolidColorBrush(Color.FromRgb(42, 34, 19))
        loginBusyPanel.BorderBrush = New SolidColorBrush(Color.FromRgb(113, 78, 24))
        loginBusyDot.Fill = New SolidColorBrush(Color.FromRgb(245, 158, 11))
        txtLoginBusy.Text = "Anmeldung wird geprüft …"
        txtLoginHint.Text = "Bitte einen Moment warten."
        statusDot.Fill = New SolidColorBrush(Color.FromRgb(245, 158, 11))

        ' This cursor is cleared by SetLoginSuccessUi or ResetLoginAttemptUi. Every path in
        ' btnLogin_Click after this call reaches one of them.
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    ''' <summary>
    ''' Switches the busy panel to the success colours and shows the name. The inputs stay disabled
    ''' from SetLoginBusyUi, so nothing can be entered during the short confirmation pause that
    ''' follows.
    ''' </summary>
    Private Sub SetLoginSuccessUi(loggedInName As String)
        txtAccountPopupTitle.Text = "Profil aktiv"

        loginBusyPanel.Visibility = Visibility.Visible
        loginBusyPanel.Background = New SolidColorBrush(Color.FromRgb(18, 48, 33))
        loginBusyPanel.BorderBrush = New SolidColorBrush(Color.FromRgb(34, 104, 65))
        loginBusyDot.Fill = New SolidColorBrush(Color.FromRgb(34, 197, 94))
        txtLoginBusy.Text = "Anmeldung erfolgreich."
        txtLoginHint.Text = $"Angemeldet als {loggedInName}."
        btnLogin.Content = "Angemeldet"

        statusDot.Fill = New SolidColorBrush(Color.FromRgb(34, 197, 94))

        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Hides the busy panel and re-enables the inputs only when there is a profile to choose from.
    ''' With zero profiles, all three stay disabled.
    ''' </summary>
    Private Sub ResetLoginAttemptUi()
        txtAccountPopupTitle.Text = "Anmelden"

        loginBusyPanel.Visibility = Visibility.Collapsed
        btnLogin.Content = "Anmelden"

        cmbProfiles.IsEnabled = cmbProfiles.Items.Count > 0
        txtPopupPassword.IsEnabled = cmbProfiles.Items.Count > 0
        btnLogin.IsEnabled = cmbProfiles.Items.Count > 0

        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Enter in the password box starts a login. e.Handled stops the key from going any further.
    ''' </summary>
    Private Sub txtPopupPassword_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter OrElse e.Key = Key.Enter Then
            e.Handled = True

            ' Checking IsEnabled keeps Enter from starting a login while one is already running,
            ' or when no profile exists.
            If btnLogin IsNot Nothing AndAlso btnLogin.IsEnabled Then
                btnLogin_Click(btnLogin, New RoutedEventArgs(Button.ClickEvent))
            End If
        End If
    End Sub
#End Region

#Region "Login Popup Button"
    ''' <summary>
    ''' Async Sub so the UI can redraw between steps. The password check itself runs on the UI
    ''' thread.
    ''' </summary>
    Private Async Sub btnLogin_Click(sender As Object, e As RoutedEventArgs)
        ' If already logged in, the button only closes the popup.
        If SessionManager.IsLoggedIn Then
            popupAccount.IsOpen = False
            Return
        End If

        ' Both the profile and a non-blank password must be present. Otherwise a warning is shown
        ' and no busy state is entered.
        Dim selectedProfile = GetSelectedLoginProfile()

        If selectedProfile Is Nothing OrElse String.IsNullOrWhiteSpace(selectedProfile.ProfilePath) Then
            HeimdallDialogService.ShowWarning("Profil auswählen", "Bitte wähle zuerst ein Profil für die Anmeldung aus.", Nothing)
            Return
        End If

        Dim password = txtPopupPassword.Password

        If String.IsNullOrWhiteSpace(password) Then
            HeimdallDialogService.ShowWarning("Passwort erforderlich", "Bitte gib das Passwort für das ausgewählte Profil ein.", Nothing)
            txtPopupPassword.Focus()
            Return
        End If

        Try
            SetLoginBusyUi()
            popupAccount.IsOpen = True
            ' Yielding at Background priority lets WPF render the busy state before the
            ' synchronous password check below blocks the UI thread.
            Await Dispatcher.Yield(System.Windows.Threading.DispatcherPriority.Background)
            Dim success = AuthenticationService.LoginWithPassword(selectedProfile.ProfilePath, password)

            ' Both the return value and the session must confirm the login. On failure the inputs
            ' are re-enabled, the popup stays open and the password is selected so it can be
            ' retyped.
            If Not success OrElse Not SessionManager.IsLoggedIn Then
                ResetLoginAttemptUi()
                UpdateUserUI()
                popupAccount.IsOpen = True
                HeimdallDialogService.ShowWarning("Anmeldung fehlgeschlagen", "Profil oder Passwort konnten nicht bestätigt werden. Bitte prüfe deine Eingaben.", Nothing)
                txtPopupPassword.SelectAll()
                txtPopupPassword.Focus()
                Return
            End If

            ' The profile is remembered, so the next LoadLoginProfiles preselects it. The password
            ' box is cleared at once on success.
            LocalUiStateService.SetLastSuccessfulProfile(selectedProfile.ProfilePath)
            txtPopupPassword.Clear()

            Dim displayName = "Benutzer"
            If SessionManager.CurrentProfile IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfile.UserName) Then
                displayName = SessionManager.CurrentProfile.UserName
            End If

            SetLoginSuccessUi(displayName)
            popupAccount.IsOpen = True

            ' Shows the success state for 1100 ms before the popup closes. Because the UI stays
            ' live during the Await, a logout or timeout can happen in this window.
            Await Task.Delay(1100)

            ResetLoginAttemptUi()

            ' The popup is closed and the layout switched only if the session survived the pause.
            ' Otherwise the reset inputs are left for a new login.
            If SessionManager.IsLoggedIn Then
                popupAccount.IsOpen = False
                UpdateUserUI()
            End If
        Catch ex As Exception
            ResetLoginAttemptUi()
            UpdateUserUI()
            popupAccount.IsOpen = True
            HeimdallDialogService.ShowWarning("Anmeldung fehlgeschlagen", "Das Profil konnte nicht entsperrt werden. Bitte versuche es erneut.", Nothing)
            txtPopupPassword.SelectAll()
            txtPopupPassword.Focus()
        End Try
    End Sub
#End Region

#Region "Auto-Logout auf Inaktivität"
    ''' <summary>
    ''' Setzt die UI und die Navigation in den abgemeldeten Ausgangszustand zurück und
    ''' benachrichtigt den Benutzer unübersehbar über die automatische Abmeldung.
    ''' </summary>
    Private Sub LogoutAfterTimeout()
        ' Each cached view releases its data through ClearForTimeout, which swallows errors. The
        ' Finally block clears the session and the popup even if something here still throws.
        Try
            If _passwordManagerView IsNot Nothing Then ClearForTimeout(AddressOf _passwordManagerView.UnloadVaultFromMemory)
            If _notesView IsNot Nothing Then ClearForTimeout(AddressOf _notesView.UnloadVaultFromMemory)
            If _urlView IsNot Nothing Then ClearForTimeout(AddressOf _urlView.UnloadVaultFromMemory)
        Finally
            ' Unlike btnLogout_Click, nothing is synced online here, and a running critical
            ' operation does not stop the logout.
            SessionManager.Clear(SessionEndReason.Timeout)
            txtPopupPassword.Clear()
            popupAccount.IsOpen = False
            ' The old page is detached here, inside Finally, so it is removed even on an
            ' exception. The dashboard is put back after the sidebar has been reset.
            MainContent.Content = Nothing
        End Try

        ' UpdateUserUI sets the normal guest hint first, and the inactivity message below then
        ' replaces it.
        UpdateUserUI()

        SetzeAktivenButton(btnDashboard)
        SetWindowTitle("Dashboard", "Dashboard/DashboardBenutzen.json")
        MainContent.Content = New UsbDashboardView()

        txtLoginHint.Text = "Wegen Inaktivität abgemeldet. Bitte erneut anmelden."

        ' The notice is queued at Background priority, so the reset UI renders first. When it
        ' runs, it is skipped if the window is closing or the user has already logged in again.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                               New Action(Sub()
                                              If IsLoaded AndAlso Not Dispatcher.HasShutdownStarted AndAlso
                                                 Not SessionManager.IsLoggedIn Then
                                                  HeimdallDialogService.Show(New HeimdallDialogOptions With {
                                                .Owner = Me,
                                                .Title = "Automatisch abgemeldet",
                                                .Message = "Du wurdest wegen längerer Inaktivität automatisch von Heimdall abgemeldet." &
                                                    Environment.NewLine & Environment.NewLine &
                                                    "Bitte melde dich erneut an, um dein Profil zu verwenden.",
                                                .DialogType = HeimdallDialogType.Information,
                                                .Buttons = HeimdallDialogButtons.OK
                                            })
                                              End If
                                          End Sub))
    End Sub

    ''' <summary>
    ''' Führt eine View-Leerungsaktion bei abgelaufener Sitzung aus, ohne dass eine Exception
    ''' den Timeout-Ablauf unterbricht.
    ''' </summary>
    ''' <param name="clear">Lambda mit der eigentlichen Leerungsaktion.</param>
    Private Shared Sub ClearForTimeout(clear As Action)
        ' Errors are swallowed so one failing view cannot stop the others or the session clear.
        Try
            clear.Invoke()
        Catch ex As Exception
            ' Während einer erzwungenen Abmeldung dürfen einzelne Bereinigungsfehler nicht
            ' verhindern, dass die übrige Sitzung zuverlässig entfernt wird.
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Gibt Tray- und Timeout-Ressourcen beim endgültigen Schließen des Fensters frei.
    ''' </summary>
    ''' <param name="e">Standard-Ereignisargumente.</param>
    Protected Overrides Sub OnClosed(e As EventArgs)
        ' The icon is hidden before disposal so it leaves the notification area at once. Each
        ' field is set to Nothing after disposal.
        If _trayIcon IsNot Nothing Then
            _trayIcon.Visible = False
            _trayIcon.Dispose()
            _trayIcon = Nothing
        End If
        If _trayMenu IsNot Nothing Then
            _trayMenu.Dispose()
            _trayMenu = Nothing
        End If
        If _trayOwnedIcon IsNot Nothing Then
            _trayOwnedIcon.Dispose()
            _trayOwnedIcon = Nothing
        End If

        ' Disposing the timeout service here stops it from calling LogoutAfterTimeout on a closed
        ' window.
        If _sessionTimeout IsNot Nothing Then
            _sessionTimeout.Dispose()
            _sessionTimeout = Nothing
        End If

        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Meldet den aktiven Benutzer manuell ab und blockiert die Abmeldung während
    ''' kritischer Heimdall-Vorgänge.
    ''' </summary>
    ''' <param name="sender">Auslösendes Steuerelement.</param>
    ''' <param name="e">Standard-Ereignisargumente.</param>
    Private Sub btnLogout_Click(sender As Object, e As RoutedEventArgs)
        ' The critical-operation check comes first, so nothing is synced or cleared while such an
        ' operation runs.
        If HeimdallOperationService.IsCriticalOperationActive Then
            HeimdallDialogService.ShowWarning("Vorgang läuft", "Bitte den laufenden Vorgang vor der Abmeldung abschließen lassen.", Nothing)
            Return
        End If
        ' Views are synced before SessionManager.Clear, so they still run with the profile loaded.
        ' Views never opened are skipped because their fields are still Nothing.
        If _passwordManagerView IsNot Nothing Then
            _passwordManagerView.SyncOnlineOnCloseIfRequired("Logout")
        End If
        If _notesView IsNot Nothing Then
            _notesView.SyncOnlineOnCloseIfRequired("Logout")
        End If
        If _urlView IsNot Nothing Then
            _urlView.SyncOnlineOnCloseIfRequired("Logout")
        End If

        ' The reason passed here is Logout, while the timeout path passes Timeout.
        SessionManager.Clear(SessionEndReason.Logout)
        txtPopupPassword.Clear()

        ' The profile list is reloaded so the popup is current for the next login. The cached
        ' views are kept and reused.
        LoadLoginProfiles()
        UpdateUserUI()
        popupAccount.IsOpen = False

        SetzeAktivenButton(btnDashboard)
        SetWindowTitle("Dashboard", "Dashboard/DashboardBenutzen.json")
        MainContent.Content = New UsbDashboardView()
    End Sub

    ''' <summary>
    ''' Clicking the account box toggles the popup. While logged out, the profile list is reloaded
    ''' before the popup opens, so profiles added in the meantime appear.
    ''' </summary>
    Private Sub bdAccountBox_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If popupAccount.IsOpen Then
            popupAccount.IsOpen = False
            Return
        End If

        If Not SessionManager.IsLoggedIn Then LoadLoginProfiles()
        UpdateUserUI()

        popupAccount.IsOpen = True

        ' Focus goes to the password box only when it is shown, which UpdateUserUI limits to the
        ' logged-out layout.
        If Not SessionManager.IsLoggedIn AndAlso txtPopupPassword IsNot Nothing AndAlso txtPopupPassword.IsVisible Then
            txtPopupPassword.Focus()
        End If
    End Sub

    ' Wichtiger Schraubenschlüssel:
    ' Kritische Vorgänge wie Migration, Export, Wiederherstellung oder Batch-Aktionen
    ' müssen explizit als HeimdallOperationService-Scope ausgedrückt sein.
    ' OnClosing darf sich nicht auf verstreute IsBusy-Flags der Views verlassen.
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' A running critical operation cancels the close before the base Closing event is raised,
        ' so no other Closing handler sees this attempt.
        If HeimdallOperationService.IsCriticalOperationActive Then
            e.Cancel = True
            HeimdallDialogService.ShowWarning("Vorgang läuft", "Bitte den laufenden Vorgang vor dem Beenden abschließen lassen.", Nothing)
            Return
        End If

        ' The base call raises Closing for other subscribers. Any of them can still set e.Cancel,
        ' so e.Cancel is checked afterwards.
        MyBase.OnClosing(e)

        ' Views are synced only when the close will really go ahead. The reason string tells them
        ' why they are syncing.
        If Not e.Cancel Then
            If _passwordManagerView IsNot Nothing Then
                _passwordManagerView.SyncOnlineOnCloseIfRequired("Heimdall wird beendet")
            End If
            If _notesView IsNot Nothing Then
                _notesView.SyncOnlineOnCloseIfRequired("Heimdall wird beendet")
            End If
            If _urlView IsNot Nothing Then
                _urlView.SyncOnlineOnCloseIfRequired("Heimdall wird beendet")
            End If
        End If
    End Sub

#Region "Window Chrome"
    ''' <summary>
    ''' A double-click on the custom title bar toggles maximize. A single press drags the window.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            ToggleWindowState()
        Else
            ' DragMove throws if the left button is no longer pressed when it runs, and that
            ' exception is ignored here.
            Try
                DragMove()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both key-change pages belong to the encryption group and follow its sub-item pattern.
    ''' </summary>
    Private Sub btnRewrapFile_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnRewrapFile)
        SetWindowTitle("Datei-Schlüssel ändern", "Rewrap/DateiSchluesselAendern.json")
        MainContent.Content = New RewrapView()
    End Sub

    Private Sub btnRewrapArchive_Click(sender As Object, e As RoutedEventArgs)
        ExpandEncryptSubMenu()
        SetzeAktiveVerschluesselung(btnRewrapArchive)
        SetWindowTitle("Archiv-Schlüssel ändern", "ArchiveRewrap/ArchivSchluesselAendern.json")
        MainContent.Content = New ArchiveRewrapView()
    End Sub

    ''' <summary>
    ''' Minimizing raises StateChanged, which hides the window to the tray.
    ''' </summary>
    Private Sub BtnMinimize_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub BtnMaximizeRestore_Click(sender As Object, e As RoutedEventArgs)
        ToggleWindowState()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Only Maximized and Normal are swapped. The icon is updated at once, even though StateChanged
    ''' will update it again.
    ''' </summary>
    Private Sub ToggleWindowState()
        If WindowState = WindowState.Maximized Then
            WindowState = WindowState.Normal
        Else
            WindowState = WindowState.Maximized
        End If

        UpdateMaximizeRestoreIcon()
    End Sub

    ''' <summary>
    ''' Keeps the maximize/restore glyph current for every state change, including ones made by the
    ''' system.
    ''' </summary>
    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs)
        UpdateMaximizeRestoreIcon()

        ' Minimizing hides the window and removes it from the taskbar, so it is reached only
        ' through the tray until RestoreFromTray shows it again.
        If WindowState = WindowState.Minimized Then
            ShowInTaskbar = False
            Hide()
        Else
            ' Only non-minimized states are recorded, so restoring never returns to Minimized.
            _restoreWindowState = WindowState
        End If
    End Sub

    ''' <summary>
    ''' Guards against the glyph element not yet existing. The glyph and tooltip describe the action
    ''' that the next click will take.
    ''' </summary>
    Private Sub UpdateMaximizeRestoreIcon()
        If txtMaxRestoreIcon Is Nothing Then Return

        If WindowState = WindowState.Maximized Then
            txtMaxRestoreIcon.Text = "❐"
            btnMaxRestoreWindow.ToolTip = "Wiederherstellen"
        Else
            txtMaxRestoreIcon.Text = "□"
            btnMaxRestoreWindow.ToolTip = "Maximieren"
        End If
    End Sub

#End Region
End Class
