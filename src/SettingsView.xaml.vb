Imports System.Globalization
Imports System.Net
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Text.Json.Nodes

Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Core

Partial Public Class SettingsView
    Inherits UserControl

    ''' <summary>
    ''' Holds "Connect", "Write" or "Delete", as set by SetStep. MarkOpenStepAsFailed reads it to
    ''' decide which dot turns to failure. ResetOnlineTestState clears it to empty, so a failure
    ''' before any step has started lands on the connect dot.
    ''' </summary>
    Private _onlineTestCurrentStep As String = String.Empty
    ''' <summary>
    ''' Remembered so keyboard focus can return to the help button once the help slider closes. It
    ''' stays Nothing when the sender is not a Button.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Each help button handler funnels through here: it records the clicked button and then opens
    ''' the slider with a path relative to the help content root.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)

        StorageSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    ''' <summary>
    ''' Each help handler maps one button to one fixed JSON file under Settings/Storage. Adding a
    ''' help topic means adding a handler and a path here.
    ''' </summary>
    Private Sub LocalStorageHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/LokalerArbeitsordner.json")
    End Sub

    Private Sub VaultNameHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/Tresorname.json")
    End Sub

    Private Sub BackupStorageHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/Sicherungsspeicher.json")
    End Sub

    Private Sub OnlineStorageHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/OnlineSpeicherUndProtokolle.json")
    End Sub

    Private Sub SftpKeyHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/SftpMitSshSchluessel.json")
    End Sub

    Private Sub OnlineTestHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Storage/Verbindungstest.json")
    End Sub

    ''' <summary>
    ''' Returns focus to the button that opened the help. If no help was opened from a Button,
    ''' nothing happens.
    ''' </summary>
    Private Sub StorageSettingsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Order matters here. InitializeComponent must run first so the named controls exist. The
    ''' handlers are attached before LoadSettingsFromActiveProfile, so loading the profile already
    ''' raises ProtocolChanged through the radio buttons. ApplyStorageToUi therefore writes the
    ''' stored port only after the protocol has been selected.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ConfigureToolTips()
        UpdateFooterVersion()

        AddHandler btnSaveSettings.Click, AddressOf SaveSettings_Click
        AddHandler btnTestOnlineConnection.Click, AddressOf TestOnlineConnection_Click
        AddHandler btnSelectLocalStorage.Click, AddressOf SelectLocalStorage_Click
        AddHandler btnSelectPasswordVault.Click, AddressOf SelectPasswordVault_Click
        AddHandler btnSelectBackupStorage.Click, AddressOf SelectBackupStorage_Click
        AddHandler btnSelectSshPrivateKey.Click, AddressOf SelectSshPrivateKey_Click
        ' All three radios share one handler. Checked fires only when a radio becomes checked, not
        ' when it is unchecked, so each protocol switch runs ProtocolChanged once.
        AddHandler rbProtocolFtps.Checked, AddressOf ProtocolChanged
        AddHandler rbProtocolPlainFtp.Checked, AddressOf ProtocolChanged
        AddHandler rbProtocolSftp.Checked, AddressOf ProtocolChanged

        ' Runs last so the form shows the active profile. If no session is logged in, only a
        ' status message appears.
        LoadSettingsFromActiveProfile()
    End Sub

    ''' <summary>
    ''' Each entry attaches a two-part tooltip, a bold-style title plus a wrapped body text, to one
    ''' control. The texts are fixed German strings.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(txtLocalStoragePath, "Lokaler Arbeitsordner", "Hier liegen die Arbeitskopien der Heimdall-Tresore. Heimdall arbeitet direkt mit diesen lokalen Dateien.")
        SetHeimdallToolTip(btnSelectLocalStorage, "Arbeitsordner auswählen", "Wählt den lokalen Ordner aus, in dem Heimdall die Arbeitskopien der Tresore verwendet.")

        SetHeimdallToolTip(txtPasswordVaultPath, "Tresorname", "Gemeinsamer Name für Passwort-, Notiz- und URL-Tresor. Heimdall ergänzt die jeweilige Dateiendung automatisch.")
        SetHeimdallToolTip(btnSelectPasswordVault, "Tresorname übernehmen", "Prüft den eingegebenen Tresornamen und übernimmt ihn für die profilgebundenen Tresore.")

        SetHeimdallToolTip(txtBackupStoragePath, "Sicherungsspeicher", "Optionaler zusätzlicher Ordner für Sicherungskopien, zum Beispiel auf NAS, Netzlaufwerk oder externer Festplatte.")
        SetHeimdallToolTip(btnSelectBackupStorage, "Sicherungsordner auswählen", "Wählt den Ordner aus, in dem Heimdall zusätzliche Sicherungskopien ablegen kann.")

        SetHeimdallToolTip(rbProtocolFtps, "FTPS", "FTP mit verschlüsselter TLS-Verbindung. Geeignet, wenn dein Server FTPS unterstützt.")
        SetHeimdallToolTip(rbProtocolSftp, "SFTP", "Sichere Dateiübertragung über SSH. Die Anmeldung kann mit Passwort oder SSH-Schlüssel erfolgen.")
        SetHeimdallToolTip(rbProtocolPlainFtp, "FTP ohne Verschlüsselung", "Unverschlüsselte FTP-Verbindung. Zugangsdaten und Übertragung sind dabei nicht durch TLS oder SSH geschützt.")

        SetHeimdallToolTip(txtOnlineHost, "Serveradresse", "Adresse des Servers, zum Beispiel server.example.de. Ein Protokollpräfix wie sftp:// ist nicht erforderlich.")
        SetHeimdallToolTip(txtOnlinePort, "Port", "Netzwerkport des Servers. Üblich sind 21 für FTP/FTPS und 22 für SFTP.")
        SetHeimdallToolTip(txtOnlineUserName, "Benutzername", "Benutzername für den Zugang zum Online-Speicher.")
        SetHeimdallToolTip(pwdOnlinePassword, "Serverpasswort", "Passwort für den Online-Zugang. Es wird verschlüsselt im aktiven Heimdall-Profil gespeichert.")
        SetHeimdallToolTip(txtSshPrivateKeyPath, "SSH-Schlüsseldatei", "Optionaler privater SSH-Schlüssel für die Anmeldung per SFTP.")
        SetHeimdallToolTip(btnSelectSshPrivateKey, "SSH-Schlüssel auswählen", "Wählt eine vorhandene private SSH-Schlüsseldatei für die SFTP-Anmeldung aus.")
        SetHeimdallToolTip(pwdSshPrivateKeyPassphrase, "Passphrase des SSH-Schlüssels", "Falls der private SSH-Schlüssel geschützt ist, wird hier seine Passphrase eingetragen.")
        SetHeimdallToolTip(txtRemoteFolder, "Ordner auf dem Server", "Ordner im Online-Speicher, den Heimdall für seine synchronisierten Tresordateien verwendet.")

        SetHeimdallToolTip(btnTestOnlineConnection, "Verbindung testen", "Prüft, ob Heimdall den Online-Speicher erreichen und mit den angegebenen Zugangsdaten verwenden kann.")
        SetHeimdallToolTip(btnSaveSettings, "Einstellungen speichern", "Speichert die Speicherorte und Zugangsdaten verschlüsselt im aktiven Profil.")
    End Sub

    ''' <summary>
    ''' Builds the tooltip content as a StackPanel with a title block and a body block. Styles are
    ''' looked up through the resource tree, and a missing resource leaves Style as Nothing, so the
    ''' default look applies. A null element is skipped without error.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then
            Return
        End If

        Dim panel As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        ' The top margin of 6 separates the body from the title. MaxWidth 400 with wrapping keeps
        ' long explanations from producing an overly wide tooltip.
        Dim textBlock As New TextBlock() With {.Text = text, .Margin = New Thickness(0, 6, 0, 0), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 400}

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        panel.Children.Add(titleBlock)
        panel.Children.Add(textBlock)

        element.ToolTip = New ToolTip() With {.Content = panel}
        ' Lets the tooltip appear even while the control is disabled, for example the test button
        ' while a test is running.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Looks up the footer by name instead of through a generated field, so the method simply
    ''' returns when the element is absent. The entry assembly is preferred, and the executing
    ''' assembly is the fallback when GetEntryAssembly returns Nothing.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim footerTextBlock As TextBlock = TryCast(FindName("txtFooterVersion"), TextBlock)
        If footerTextBlock Is Nothing Then
            Return
        End If

        Dim assembly As Assembly = Assembly.GetEntryAssembly()
        If assembly Is Nothing Then
            assembly = Assembly.GetExecutingAssembly()
        End If

        Dim version As Version = assembly.GetName().Version
        ' Without a version, only the product name is shown. Otherwise a "V" and the trimmed
        ' version string are appended.
        footerTextBlock.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then
            Return String.Empty
        End If

        Dim result As String = version.Major.ToString() & "." & version.Minor.ToString()
        If version.Build > 0 OrElse version.Revision > 0 Then
            result &= "." & Math.Max(0, version.Build).ToString()
        End If

        If version.Revision > 0 Then
            result &= "." & version.Revision.ToString()
        End If

        Return result
    End Function

    ''' <summary>
    ''' First reads and normalizes every field, then validates and creates folders. Next it loads
    ''' the existing encrypted payload, replaces its storage and vault sections, saves it, and only
    ''' then writes the normalized values back to the form. Every early Return still passes through
    ''' Finally, so the root secret copy is wiped on each path.
    ''' </summary>
    Private Sub SaveSettings_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn Then
            txtSettingsStatus.Text = "Kein aktives Profil geladen"
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            Dim localStoragePath As String = NormalizeLocalPath(txtLocalStoragePath.Text)
            Dim basisVaultName As String = NormalizeBasisVaultName(txtPasswordVaultPath.Text)
            Dim passwordVaultFileName As String = BuildVaultFileName(basisVaultName, ".hpv")
            Dim notesVaultFileName As String = BuildVaultFileName(basisVaultName, ".hnv")
            Dim backupStoragePath As String = NormalizeLocalPath(txtBackupStoragePath.Text)
            Dim onlineHost As String = NormalizeHost(txtOnlineHost.Text)
            ' ParsePort throws InvalidOperationException for a non-numeric or out-of-range port.
            ' The Catch below turns that into "Speichern fehlgeschlagen: Port ist ungültig." All
            ' parsing happens before any folder is created, so a bad port stops the save before
            ' the disk is touched.
            Dim onlinePort As Integer = ParsePort(txtOnlinePort.Text)
            Dim onlineProtocol As String = GetSelectedProtocol()
            ' The two protocols normalize the folder differently. For example, "daten\sync"
            ' becomes "/daten/sync" for FTP/FTPS but stays relative as "daten/sync" for SFTP. A
            ' blank folder becomes "/" for FTP/FTPS and "." for SFTP.
            Dim remoteFolder As String = If(onlineProtocol = "SFTP", NormalizeSftpRemoteFolder(txtRemoteFolder.Text), NormalizeRemoteFolder(txtRemoteFolder.Text))

            ' Only the local working folder is required. The backup folder and all online fields
            ' may stay empty.
            If String.IsNullOrWhiteSpace(localStoragePath) Then
                txtSettingsStatus.Text = "Lokaler Speicher fehlt"
                Return
            End If

            ' Missing folders are created on save. An invalid path or an access problem throws
            ' here and is reported by the Catch below.
            If Not IO.Directory.Exists(localStoragePath) Then
                IO.Directory.CreateDirectory(localStoragePath)
            End If

            If Not String.IsNullOrWhiteSpace(backupStoragePath) AndAlso Not IO.Directory.Exists(backupStoragePath) Then
                IO.Directory.CreateDirectory(backupStoragePath)
            End If

            ' Works on a copy of the session secret, which Finally overwrites with zeros.
            rootSecret = SessionManager.GetRootSecretCopy()

            ' The whole payload is loaded first so that every section this view does not edit is
            ' written back unchanged by the save below.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, errorMessage) Then
                txtSettingsStatus.Text = "Einstellungen konnten nicht geladen werden: " & errorMessage
                Return
            End If

            ' Storage is replaced as a fresh object, so any StorageSettings property not listed
            ' here takes that type's default. The user name is trimmed, while the password and
            ' passphrase are kept exactly as typed, including spaces.
            payload.Storage = New StorageSettings() With {
                .LocalStoragePath = localStoragePath,
                .OnlineProtocol = onlineProtocol,
                .OnlineHost = onlineHost,
                .OnlinePort = onlinePort,
                .OnlineUserName = txtOnlineUserName.Text.Trim(),
                .OnlinePassword = pwdOnlinePassword.Password,
                .SshPrivateKeyPath = NormalizeLocalPath(txtSshPrivateKeyPath.Text),
                .SshPrivateKeyPassphrase = pwdSshPrivateKeyPassphrase.Password,
                .OnlineRemotePath = remoteFolder,
                .BackupStoragePath = backupStoragePath
            }

            ' Sections may be Nothing in a loaded payload. They are created here so the
            ' assignments below cannot hit a null reference.
            If payload.PasswordManager Is Nothing Then
                payload.PasswordManager = New PasswordManagerSettingsPayload()
            End If

            If payload.Notes Is Nothing Then
                payload.Notes = New NotesSettingsPayload()
            End If

            ' Local and online file names are always identical, and LocalFilePath is cleared so
            ' that only the file name counts. An empty or invalid vault name makes both names
            ' empty strings, because BuildVaultFileName returns String.Empty.
            payload.PasswordManager.LocalFileName = passwordVaultFileName
            payload.PasswordManager.LocalFilePath = String.Empty
            payload.PasswordManager.OnlineFileName = passwordVaultFileName

            payload.Notes.LocalFileName = notesVaultFileName
            payload.Notes.LocalFilePath = String.Empty
            payload.Notes.OnlineFileName = notesVaultFileName

            ' An empty vault name clears the id. Otherwise an existing id is kept and a new GUID
            ' ("D" format, hyphenated) is generated only when none exists, so renaming the vault
            ' keeps its id.
            If String.IsNullOrWhiteSpace(basisVaultName) Then
                payload.PasswordManager.VaultId = String.Empty
            ElseIf String.IsNullOrWhiteSpace(payload.PasswordManager.VaultId) Then
                payload.PasswordManager.VaultId = Guid.NewGuid().ToString("D")
            End If

            ' The form is updated only after a successful save. On failure the text boxes keep
            ' what the user typed.
            If Not ProfileFileService.SavePayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, errorMessage) Then
                txtSettingsStatus.Text = "Einstellungen konnten nicht gespeichert werden: " & errorMessage
                Return
            End If

            txtLocalStoragePath.Text = localStoragePath
            txtPasswordVaultPath.Text = basisVaultName
            txtBackupStoragePath.Text = backupStoragePath
            txtOnlineHost.Text = onlineHost
            txtOnlinePort.Text = onlinePort.ToString(CultureInfo.InvariantCulture)
            txtRemoteFolder.Text = remoteFolder
            txtSshPrivateKeyPath.Text = NormalizeLocalPath(txtSshPrivateKeyPath.Text)
            txtSettingsStatus.Text = "Einstellungen gespeichert"
        Catch ex As Exception
            txtSettingsStatus.Text = "Speichern fehlgeschlagen: " & ex.Message
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same secret-copy pattern as the save path. Missing Storage or PasswordManager
    ''' sections are created only in memory so the UI code can read them; nothing is saved here.
    ''' </summary>
    Private Sub LoadSettingsFromActiveProfile()
        If Not SessionManager.IsLoggedIn Then
            txtSettingsStatus.Text = "Kein aktives Profil geladen"
            Return
        End If

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim errorMessage As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, errorMessage) Then
                txtSettingsStatus.Text = "Einstellungen konnten nicht geladen werden: " & errorMessage
                Return
            End If

            If payload.Storage Is Nothing Then
                payload.Storage = New StorageSettings()
            End If

            If payload.PasswordManager Is Nothing Then
                payload.PasswordManager = New PasswordManagerSettingsPayload()
            End If

            ApplyStorageToUi(payload.Storage)
            ' The vault name is not stored separately. It is derived from the stored vault file
            ' names.
            txtPasswordVaultPath.Text = GetConfiguredBasisVaultName(payload)
            txtSettingsStatus.Text = "Einstellungen geladen"
        Catch ex As Exception
            txtSettingsStatus.Text = "Einstellungen konnten nicht geladen werden: " & ex.Message
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub

    ''' <summary>
    ''' Null properties are shown as empty strings. The remote folder is normalized according to the
    ''' stored protocol, compared trimmed and case-insensitively, so a stored " sftp " counts as
    ''' SFTP.
    ''' </summary>
    Private Sub ApplyStorageToUi(storage As StorageSettings)
        txtLocalStoragePath.Text = If(storage.LocalStoragePath, String.Empty)
        txtBackupStoragePath.Text = If(storage.BackupStoragePath, String.Empty)
        txtOnlineHost.Text = If(storage.OnlineHost, String.Empty)
        txtOnlineUserName.Text = If(storage.OnlineUserName, String.Empty)
        pwdOnlinePassword.Password = If(storage.OnlinePassword, String.Empty)
        txtSshPrivateKeyPath.Text = If(storage.SshPrivateKeyPath, String.Empty)
        pwdSshPrivateKeyPassphrase.Password = If(storage.SshPrivateKeyPassphrase, String.Empty)
        txtRemoteFolder.Text = If((If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant() = "SFTP"),
                              NormalizeSftpRemoteFolder(storage.OnlineRemotePath),
                              NormalizeRemoteFolder(storage.OnlineRemotePath))
        ' SelectProtocol checks a radio, which raises ProtocolChanged and resets the port to 21 or
        ' 22. The stored port is written afterwards so that it wins. A stored port of 0 or below
        ' is shown as 21.
        SelectProtocol(storage.OnlineProtocol)
        txtOnlinePort.Text = If(storage.OnlinePort > 0, storage.OnlinePort, 21).ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' SFTP wins over plain FTP. Anything else, including no radio checked at all, yields "FTPS".
    ''' </summary>
    Private Function GetSelectedProtocol() As String
        If rbProtocolSftp.IsChecked = True Then
            Return "SFTP"
        ElseIf rbProtocolPlainFtp.IsChecked = True Then
            Return "FTP"
        Else
            Return "FTPS"
        End If
    End Function

    ''' <summary>
    ''' A null or blank value selects plain FTP. An unrecognized value such as "XYZ" selects FTPS,
    ''' because FTPS is checked exactly when neither of the first two matched. Example: " sftp " is
    ''' trimmed and upper-cased to "SFTP".
    ''' </summary>
    Private Sub SelectProtocol(protocol As String)
        Dim selectedProtocol As String = If(protocol, "FTP").Trim().ToUpperInvariant()
        rbProtocolSftp.IsChecked = (selectedProtocol = "SFTP")
        rbProtocolPlainFtp.IsChecked = (selectedProtocol = "FTP" OrElse selectedProtocol.Length = 0)
        rbProtocolFtps.IsChecked = Not rbProtocolSftp.IsChecked AndAlso Not rbProtocolPlainFtp.IsChecked
        ' Called explicitly because Checked does not fire again for a radio that was already
        ' checked. Without this call, the SFTP panel visibility could stay stale after loading.
        UpdateProtocolUi()
    End Sub

    ''' <summary>
    ''' Cancelling the dialog returns Nothing and leaves the box and the status unchanged. The
    ''' choice is stored only when the user saves.
    ''' </summary>
    Private Sub SelectLocalStorage_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedPath As String = SelectFolder("Lokalen Heimdall-Speicher auswählen", txtLocalStoragePath.Text)
        If Not String.IsNullOrWhiteSpace(selectedPath) Then
            txtLocalStoragePath.Text = selectedPath
            txtSettingsStatus.Text = "Lokaler Speicher ausgewählt"
        End If
    End Sub

    ''' <summary>
    ''' Opens no dialog. It validates the typed name and previews the resulting file names; for
    ''' example, "Privat.hpv" is accepted as "Privat" and shows "Privat.hpv / Privat.hnv". Nothing
    ''' is persisted until the user saves.
    ''' </summary>
    Private Sub SelectPasswordVault_Click(sender As Object, e As RoutedEventArgs)
        Dim basisVaultName As String = NormalizeBasisVaultName(txtPasswordVaultPath.Text)

        If String.IsNullOrWhiteSpace(basisVaultName) Then
            txtSettingsStatus.Text = "Bitte einen gültigen Tresornamen ohne Dateiendung eingeben."
            txtPasswordVaultPath.Focus()
            Return
        End If

        txtPasswordVaultPath.Text = basisVaultName
        txtSettingsStatus.Text = "Tresorname übernommen: " & basisVaultName & "  →  " & BuildVaultFileName(basisVaultName, ".hpv") & " / " & BuildVaultFileName(basisVaultName, ".hnv")
    End Sub

    Private Sub SelectBackupStorage_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedPath As String = SelectFolder("Sicherungsspeicher auswählen", txtBackupStoragePath.Text)
        If Not String.IsNullOrWhiteSpace(selectedPath) Then
            txtBackupStoragePath.Text = selectedPath
            txtSettingsStatus.Text = "Sicherungsspeicher ausgewählt"
        End If
    End Sub

    Private Sub SelectSshPrivateKey_Click(sender As Object, e As RoutedEventArgs)
        ' The first filter matches common private key names: id_ prefixes plus .pem, .key and
        ' .ppk. The second filter allows any file.
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {.Title = "SSH-Schlüsseldatei auswählen", .Filter = "SSH-Schlüsseldateien|id_*;*.pem;*.key;*.ppk|Alle Dateien|*.*", .Multiselect = False}

        Dim currentKeyPath As String = NormalizeLocalPath(txtSshPrivateKeyPath.Text)
        ' The dialog starts at the current key only when that file still exists. Otherwise the
        ' dialog's default location is used.
        If Not String.IsNullOrWhiteSpace(currentKeyPath) AndAlso IO.File.Exists(currentKeyPath) Then
            dialog.InitialDirectory = IO.Path.GetDirectoryName(currentKeyPath)
            dialog.FileName = IO.Path.GetFileName(currentKeyPath)
        End If

        If dialog.ShowDialog() = True Then
            txtSshPrivateKeyPath.Text = dialog.FileName
            txtSettingsStatus.Text = "SSH-Schlüssel ausgewählt"
        End If
    End Sub

    ''' <summary>
    ''' Returns the chosen folder, or Nothing when the dialog is cancelled. The current path seeds
    ''' the dialog only when it names an existing directory.
    ''' </summary>
    Private Function SelectFolder(title As String, currentPath As String) As String
        Dim dialog As New Microsoft.Win32.OpenFolderDialog() With {
            .Title = title,
            .Multiselect = False
        }

        Dim normalizedCurrentPath As String = NormalizeLocalPath(currentPath)
        If Not String.IsNullOrWhiteSpace(normalizedCurrentPath) AndAlso IO.Directory.Exists(normalizedCurrentPath) Then
            dialog.InitialDirectory = normalizedCurrentPath
        End If

        If dialog.ShowDialog() = True Then
            Return dialog.FolderName
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Checked can fire while the XAML is still being loaded, before later named fields are
    ''' assigned, hence the null guards. Switching protocols overwrites any port the user typed with
    ''' 22 for SFTP or 21 for FTP/FTPS.
    ''' </summary>
    Private Sub ProtocolChanged(sender As Object, e As RoutedEventArgs)
        If txtOnlinePort Is Nothing Then
            Return
        End If

        If rbProtocolSftp IsNot Nothing AndAlso rbProtocolSftp.IsChecked = True Then
            txtOnlinePort.Text = "22"
        ElseIf rbProtocolFtps IsNot Nothing AndAlso rbProtocolFtps.IsChecked = True Then
            txtOnlinePort.Text = "21"
        ElseIf rbProtocolPlainFtp IsNot Nothing AndAlso rbProtocolPlainFtp.IsChecked = True Then
            txtOnlinePort.Text = "21"
        End If

        UpdateProtocolUi()
    End Sub

    ''' <summary>
    ''' The SFTP key options are shown only while SFTP is checked. Collapsed also removes the panel
    ''' from the layout.
    ''' </summary>
    Private Sub UpdateProtocolUi()
        If pnlSftpOptions Is Nothing Then
            Return
        End If

        pnlSftpOptions.Visibility = If(rbProtocolSftp IsNot Nothing AndAlso rbProtocolSftp.IsChecked = True, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Puts all three steps back to their labels and idle dots and clears the current step. A
    ''' failure raised before any step starts therefore marks the connect step.
    ''' </summary>
    Private Sub ResetOnlineTestState()
        _onlineTestCurrentStep = String.Empty
        txtOnlineTestConnect.Text = "Verbinden"
        txtOnlineTestWrite.Text = "Schreiben"
        txtOnlineTestDelete.Text = "Löschen"
        SetOnlineTestDotIdle(dotOnlineTestConnect)
        SetOnlineTestDotIdle(dotOnlineTestWrite)
        SetOnlineTestDotIdle(dotOnlineTestDelete)
        txtOnlineTestStatus.Text = "Nicht getestet."
    End Sub

    ''' <summary>
    ''' The message is wrapped in a plain Exception, so BuildOnlineTestErrorMessage falls through to
    ''' its generic branch. For example, "Port ist ungültig." is shown as "Online-Test
    ''' fehlgeschlagen: Port ist ungültig." The dot marked is the one for the last step SetStep
    ''' entered.
    ''' </summary>
    Private Sub MarkOpenStepAsFailed(message As String)
        Dim errorMessage As String = BuildOnlineTestErrorMessage(New Exception(message), GetSelectedProtocol())
        Select Case _onlineTestCurrentStep
            Case "Write"
                SetOnlineTestDot(dotOnlineTestWrite, False)
            Case "Delete"
                SetOnlineTestDot(dotOnlineTestDelete, False)
            Case Else
                SetOnlineTestDot(dotOnlineTestConnect, False)
        End Select

        txtOnlineTestStatus.Text = errorMessage
    End Sub

    ''' <summary>
    ''' Unwraps nested TargetInvocationException layers first, so reflection calls report the
    ''' library's real exception. WebException is mapped by its status. SSH.NET errors are
    ''' recognized by type name, because the library is only bound late. InvalidOperationException
    ''' and FileNotFoundException carry the view's own validation text and pass it through
    ''' unchanged.
    ''' </summary>
    Private Function BuildOnlineTestErrorMessage(ex As Exception, protocol As String) As String
        Dim actualException As Exception = ex
        While TypeOf actualException Is Reflection.TargetInvocationException AndAlso actualException.InnerException IsNot Nothing
            actualException = actualException.InnerException
        End While

        Dim exceptionTypeName As String = actualException.GetType().FullName
        Dim exceptionMessage As String = If(actualException.Message, String.Empty)

        If TypeOf actualException Is WebException Then
            Dim webException As WebException = DirectCast(actualException, WebException)

            ' Name resolution is detected either by status or by the English message text. A
            ' message match still counts when the status differs.
            If webException.Status = WebExceptionStatus.NameResolutionFailure OrElse exceptionMessage.IndexOf("remote name could not be resolved", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Servername konnte nicht aufgelöst werden. Bitte Hostnamen prüfen."
            End If

            If webException.Status = WebExceptionStatus.ConnectFailure Then
                Return "Server ist nicht erreichbar. Bitte Host, Port und Netzwerk prüfen."
            End If

            If webException.Status = WebExceptionStatus.Timeout Then
                Return "Verbindungstest abgebrochen: Zeitüberschreitung."
            End If

            If webException.Status = WebExceptionStatus.TrustFailure Then
                Return "TLS-Zertifikat wurde nicht akzeptiert."
            End If

            ' Any other WebException status falls through to a generic FTP/FTPS text that includes
            ' the raw message.
            Return "FTP/FTPS-Verbindung fehlgeschlagen: " & exceptionMessage
        End If

        ' The type-name check applies only when the protocol is "SFTP". Message matching is
        ' case-insensitive and looks for substrings.
        If protocol = "SFTP" AndAlso exceptionTypeName IsNot Nothing AndAlso exceptionTypeName.Contains("Renci.SshNet") Then
            If exceptionMessage.IndexOf("Channel was closed", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "SFTP-Kanal wurde vom Server geschlossen. Wahrscheinlich ist dies kein SFTP/SSH-Zugang, der Port ist falsch oder SFTP ist serverseitig deaktiviert."
            End If

            If exceptionMessage.IndexOf("Permission denied", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "SFTP-Anmeldung abgelehnt. Bitte Benutzername, Passwort oder SSH-Schlüssel prüfen."
            End If

            Return "SFTP-Verbindung fehlgeschlagen: " & exceptionMessage
        End If

        If TypeOf actualException Is InvalidOperationException OrElse TypeOf actualException Is IO.FileNotFoundException Then
            Return exceptionMessage
        End If

        Return "Online-Test fehlgeschlagen: " & exceptionMessage
    End Function

    ''' <summary>
    ''' Picks the dot for the target, resets the label to its fixed step name and records the step
    ''' as current. A neutral call only idles the dot and leaves the status untouched. Otherwise,
    ''' success = Nothing means pending, True shows a fixed success text, and False shows the given
    ''' text without its step prefix. The text argument is used only on failure.
    ''' </summary>
    Private Sub SetStep(target As TextBlock, text As String, success As Boolean?, Optional neutral As Boolean = False)
        Dim dot As Ellipse = GetStepDot(target)
        If dot Is Nothing Then
            Return
        End If

        If target Is txtOnlineTestConnect Then
            target.Text = "Verbinden"
            _onlineTestCurrentStep = "Connect"
        ElseIf target Is txtOnlineTestWrite Then
            target.Text = "Schreiben"
            _onlineTestCurrentStep = "Write"
        ElseIf target Is txtOnlineTestDelete Then
            target.Text = "Löschen"
            _onlineTestCurrentStep = "Delete"
        End If

        If neutral Then
            SetOnlineTestDotIdle(dot)
            Return
        End If

        SetOnlineTestDot(dot, success)

        ' On success, the status text depends on the step. A successful delete is the last FTP
        ' step, so it reports the whole test as successful.
        If success.HasValue Then
            If success.Value Then
                If target Is txtOnlineTestConnect Then
                    txtOnlineTestStatus.Text = "Verbindung erfolgreich."
                ElseIf target Is txtOnlineTestWrite Then
                    txtOnlineTestStatus.Text = "Testdatei wurde geschrieben."
                ElseIf target Is txtOnlineTestDelete Then
                    txtOnlineTestStatus.Text = "Online-Test erfolgreich."
                End If
            Else
                txtOnlineTestStatus.Text = RemoveStepPrefix(text)
            End If
        Else
            If target Is txtOnlineTestConnect Then
                txtOnlineTestStatus.Text = "Verbindung wird geprüft..."
            ElseIf target Is txtOnlineTestWrite Then
                txtOnlineTestStatus.Text = "Testdatei wird geschrieben..."
            ElseIf target Is txtOnlineTestDelete Then
                txtOnlineTestStatus.Text = "Testdatei wird gelöscht..."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for any other TextBlock. SetStep then returns without changing anything.
    ''' </summary>
    Private Function GetStepDot(target As TextBlock) As Ellipse
        If target Is txtOnlineTestConnect Then
            Return dotOnlineTestConnect
        ElseIf target Is txtOnlineTestWrite Then
            Return dotOnlineTestWrite
        ElseIf target Is txtOnlineTestDelete Then
            Return dotOnlineTestDelete
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Every call creates a new brush with one fixed RGB value for the idle state.
    ''' </summary>
    Private Sub SetOnlineTestDotIdle(dot As Ellipse)
        dot.Fill = New SolidColorBrush(Color.FromRgb(100, 116, 139))
    End Sub

    ''' <summary>
    ''' A tri-state value maps to one fixed RGB brush each: Nothing means pending, True means
    ''' success, and False means failure.
    ''' </summary>
    Private Sub SetOnlineTestDot(dot As Ellipse, state As Boolean?)
        If Not state.HasValue Then
            dot.Fill = New SolidColorBrush(Color.FromRgb(245, 158, 11))
            Return
        End If

        If state.Value Then
            dot.Fill = New SolidColorBrush(Color.FromRgb(52, 211, 153))
        Else
            dot.Fill = New SolidColorBrush(Color.FromRgb(248, 113, 113))
        End If
    End Sub


    ''' <summary>
    ''' Example: "1. Verbinden: fehlgeschlagen - Zeitüberschreitung" loses its step marker and
    ''' becomes "fehlgeschlagen - Zeitüberschreitung", then the "fehlgeschlagen -" lead is cut to
    ''' leave "Zeitüberschreitung". The markers are removed wherever they occur in the string. Blank
    ''' input yields a generic failure text.
    ''' </summary>
    Private Function RemoveStepPrefix(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "Online-Test fehlgeschlagen."
        End If

        Dim cleanValue As String = value.Replace("1. Verbinden:", String.Empty).Replace("2. Schreiben:", String.Empty).Replace("3. Löschen:", String.Empty).Trim()
        If cleanValue.StartsWith("fehlgeschlagen -", StringComparison.OrdinalIgnoreCase) Then
            cleanValue = cleanValue.Substring("fehlgeschlagen -".Length).Trim()
        End If

        Return cleanValue
    End Function

    ''' <summary>
    ''' Keeps only the file-name part and strips one known vault extension, compared
    ''' case-insensitively. For example, "C:\Tresore\Privat.HPV" gives "Privat", "a.hpv.hnv" gives
    ''' "a.hpv", and "Privat.txt" stays unchanged. Any invalid file-name character or any exception
    ''' yields String.Empty, which callers treat as "no valid name".
    ''' </summary>
    Private Function NormalizeBasisVaultName(value As String) As String
        Try
            Dim normalized As String = IO.Path.GetFileName((If(value, String.Empty)).Trim())
            If String.IsNullOrWhiteSpace(normalized) Then
                Return String.Empty
            End If

            Dim extension As String = IO.Path.GetExtension(normalized)
            If String.Equals(extension, ".hpv", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(extension, ".hnv", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(extension, ".huv", StringComparison.OrdinalIgnoreCase) Then
                normalized = IO.Path.GetFileNameWithoutExtension(normalized)
            End If

            normalized = normalized.Trim()
            If String.IsNullOrWhiteSpace(normalized) Then
                Return String.Empty
            End If

            Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()
            For Each invalidChar As Char In invalidChars
                If normalized.Contains(invalidChar) Then
                    Return String.Empty
                End If
            Next

            Return normalized
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Re-normalizes the name, so a full path or an existing vault extension is accepted. The
    ''' extension gets a dot if it lacks one and is lower-cased: "Privat" with "HPV" gives
    ''' "Privat.hpv". An invalid name gives String.Empty whatever the extension; a blank extension
    ''' gives the bare name.
    ''' </summary>
    Private Function BuildVaultFileName(basisVaultName As String, [extension] As String) As String
        Dim normalizedBasisVaultName As String = NormalizeBasisVaultName(basisVaultName)
        If String.IsNullOrWhiteSpace(normalizedBasisVaultName) Then
            Return String.Empty
        End If

        Dim normalizedExtension As String = (If([extension], String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedExtension) Then
            Return normalizedBasisVaultName
        End If

        If Not normalizedExtension.StartsWith(".", StringComparison.Ordinal) Then
            normalizedExtension = "." & normalizedExtension
        End If

        Return normalizedBasisVaultName & normalizedExtension.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Takes the first non-blank value in this order: the password manager's LocalFileName,
    ''' LocalFilePath and OnlineFileName, then the same three from Notes. Only the chosen value is
    ''' normalized. If it contains invalid characters, the result is empty and later fallbacks are
    ''' not tried.
    ''' </summary>
    Private Function GetConfiguredBasisVaultName(payload As ProfilePayload) As String
        If payload Is Nothing Then
            Return String.Empty
        End If

        Dim configuredVaultName As String = String.Empty
        If payload.PasswordManager IsNot Nothing Then
            configuredVaultName = If(payload.PasswordManager.LocalFileName, String.Empty)
            If String.IsNullOrWhiteSpace(configuredVaultName) Then
                configuredVaultName = If(payload.PasswordManager.LocalFilePath, String.Empty)
            End If
            If String.IsNullOrWhiteSpace(configuredVaultName) Then
                configuredVaultName = If(payload.PasswordManager.OnlineFileName, String.Empty)
            End If
        End If

        If String.IsNullOrWhiteSpace(configuredVaultName) AndAlso payload.Notes IsNot Nothing Then
            configuredVaultName = If(payload.Notes.LocalFileName, String.Empty)
            If String.IsNullOrWhiteSpace(configuredVaultName) Then
                configuredVaultName = If(payload.Notes.LocalFilePath, String.Empty)
            End If
            If String.IsNullOrWhiteSpace(configuredVaultName) Then
                configuredVaultName = If(payload.Notes.OnlineFileName, String.Empty)
            End If
        End If

        Return NormalizeBasisVaultName(configuredVaultName)
    End Function

    Private Function NormalizeLocalPath(value As String) As String
        ' Null becomes empty. Surrounding whitespace and any trailing separators of either kind
        ' are removed, so "D:\Daten\\ " becomes "D:\Daten".
        Return (If(value, String.Empty)).Trim().TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
    End Function

    Private Function NormalizeHost(value As String) As String
        Dim cleanedHost As String = (If(value, String.Empty)).Trim()
        cleanedHost = cleanedHost.Replace("ftps://", "", StringComparison.OrdinalIgnoreCase)
        cleanedHost = cleanedHost.Replace("sftp://", "", StringComparison.OrdinalIgnoreCase)
        cleanedHost = cleanedHost.Replace("ftp://", "", StringComparison.OrdinalIgnoreCase)
        Return cleanedHost.Trim("/"c)
    End Function

    ''' <summary>
    ''' Accepts 1 through 65535 and parses with the current culture. Anything else throws
    ''' InvalidOperationException, which both the save and test handlers catch and show as status
    ''' text.
    ''' </summary>
    Private Function ParsePort(value As String) As Integer
        Dim port As Integer
        If Not Integer.TryParse(value, port) OrElse port <= 0 OrElse port > 65535 Then
            Throw New InvalidOperationException("Port ist ungültig.")
        End If

        Return port
    End Function

    ''' <summary>
    ''' FTP paths are always absolute. Example: " daten\sync/ " becomes "/daten/sync". Blank input
    ''' returns "/", while input made only of slashes trims down to an empty string. Repeated inner
    ''' slashes are kept here, unlike in the SFTP variant.
    ''' </summary>
    Private Function NormalizeRemoteFolder(value As String) As String
        Dim folder As String = (If(value, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(folder) Then
            Return "/"
        End If

        folder = folder.Replace("\", "/")
        If Not folder.StartsWith("/") Then
            folder = "/" & folder
        End If

        Return folder.TrimEnd("/"c)
    End Function

    Private Function NormalizeSftpRemoteFolder(value As String) As String
        Dim folder As String = (If(value, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(folder) Then
            Return "."
        End If

        folder = folder.Replace("\", "/")

        While folder.Contains("//")
            folder = folder.Replace("//", "/")
        End While

        If folder <> "/" Then
            folder = folder.TrimEnd("/"c)
        End If

        Return folder
    End Function
    ''' <summary>
    ''' Runs SetStep on the dispatcher's thread and blocks the calling thread until it has finished.
    ''' </summary>
    Private Sub SetStepOnUi(target As TextBlock, text As String, success As Boolean?)
        Dispatcher.Invoke(Sub() SetStep(target, text, success))
    End Sub

    ''' <summary>
    ''' Creates an SSH.NET SftpClient purely through reflection, so the library needs to be present
    ''' only at run time. Without a key path, the client is built from host, port, user and
    ''' password. With a key path, the chain is PrivateKeyFile, then PrivateKeyAuthenticationMethod,
    ''' then ConnectionInfo, then the client, and the password is not used. Both results pass
    ''' through SftpHostKeyTrust.Attach with host and port.
    ''' </summary>
    Private Function CreateSftpClient(host As String, port As Integer, userName As String, password As String, privateKeyPath As String, privateKeyPassphrase As String) As Object
        Dim sftpClientType As Type = ResolveType("Renci.SshNet.SftpClient, Renci.SshNet")
        If sftpClientType Is Nothing Then
            Throw New InvalidOperationException("Die SFTP-Unterstützung ist in dieser Heimdall-Installation nicht verfügbar.")
        End If

        If String.IsNullOrWhiteSpace(privateKeyPath) Then
            Return Services.SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, host, port, userName, password), host, port)
        End If

        Dim privateKeyFileType As Type = ResolveType("Renci.SshNet.PrivateKeyFile, Renci.SshNet")
        Dim privateKeyAuthenticationType As Type = ResolveType("Renci.SshNet.PrivateKeyAuthenticationMethod, Renci.SshNet")
        Dim connectionInfoType As Type = ResolveType("Renci.SshNet.ConnectionInfo, Renci.SshNet")
        Dim authenticationMethodType As Type = ResolveType("Renci.SshNet.AuthenticationMethod, Renci.SshNet")

        If privateKeyFileType Is Nothing OrElse privateKeyAuthenticationType Is Nothing OrElse connectionInfoType Is Nothing OrElse authenticationMethodType Is Nothing Then
            Throw New InvalidOperationException("Die SFTP-Unterstützung konnte nicht geladen werden.")
        End If

        Dim privateKeyFile As Object
        ' The one-argument constructor is used for a key without a passphrase, and the
        ' two-argument constructor when a passphrase is given.
        If String.IsNullOrWhiteSpace(privateKeyPassphrase) Then
            privateKeyFile = Activator.CreateInstance(privateKeyFileType, privateKeyPath)
        Else
            privateKeyFile = Activator.CreateInstance(privateKeyFileType, privateKeyPath, privateKeyPassphrase)
        End If

        ' Arrays are created with the exact element types because Activator.CreateInstance selects
        ' constructors by the runtime types of its arguments. An Object() array would not match
        ' the typed array parameters.
        Dim keyFilesArray As Array = Array.CreateInstance(privateKeyFileType, 1)
        keyFilesArray.SetValue(privateKeyFile, 0)

        Dim authenticationMethod As Object = Activator.CreateInstance(privateKeyAuthenticationType, userName, keyFilesArray)
        Dim authMethodsArray As Array = Array.CreateInstance(authenticationMethodType, 1)
        authMethodsArray.SetValue(authenticationMethod, 0)
        Dim connectionInfo As Object = Activator.CreateInstance(connectionInfoType, host, port, userName, authMethodsArray)

        Return Services.SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, New Object() {connectionInfo}), host, port)
    End Function

    ''' <summary>
    ''' First tries the assembly-qualified name, which can load the assembly if it is found. Then it
    ''' scans assemblies already loaded into the AppDomain for the namespace-qualified name, which
    ''' is the part before the first comma. The result is Nothing if neither attempt finds the type.
    ''' </summary>
    Private Function ResolveType(assemblyQualifiedName As String) As Type
        Dim resolvedType As Type = Type.GetType(assemblyQualifiedName, False)
        If resolvedType IsNot Nothing Then
            Return resolvedType
        End If

        For Each assemblyInstance As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            resolvedType = assemblyInstance.GetType(assemblyQualifiedName.Split(","c)(0), False)
            If resolvedType IsNot Nothing Then
                Return resolvedType
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Calls a public instance method by name. A TargetInvocationException is unwrapped so callers
    ''' see the library's own exception; this is what lets BuildOnlineTestErrorMessage recognize
    ''' SSH.NET errors.
    ''' </summary>
    Private Sub InvokeObject(target As Object, methodName As String, ParamArray args As Object())
        Try
            target.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.Public, Nothing, target, args)
        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same late-bound call and unwrapping as InvokeObject, but it returns the method's result.
    ''' </summary>
    Private Function InvokeFunction(target As Object, methodName As String, ParamArray args As Object()) As Object
        Try
            Return target.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.Public, Nothing, target, args)
        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Examples: folder "." with "a.txt" gives "a.txt"; folder "/" gives "/a.txt"; folder
    ''' "data//x/" with "/a.txt" gives "data/x/a.txt". The folder is re-normalized the SFTP way
    ''' first.
    ''' </summary>
    Private Function CombineRemotePath(remoteFolder As String, fileName As String) As String
        Dim normalizedRemoteFolder As String = NormalizeSftpRemoteFolder(remoteFolder)
        If normalizedRemoteFolder = "." Then
            Return fileName.TrimStart("/"c)
        End If

        If normalizedRemoteFolder = "/" Then
            Return "/" & fileName.TrimStart("/"c)
        End If

        Return normalizedRemoteFolder.TrimEnd("/"c) & "/" & fileName.TrimStart("/"c)
    End Function

    ''' <summary>
    ''' Only the file name is percent-escaped; the folder goes in as is. For example, folder "/sync"
    ''' with "a b.txt" yields the path "/sync/a%20b.txt". The scheme is always ftp, because TLS is
    ''' switched on through the request rather than through the URI.
    ''' </summary>
    Private Function BuildFtpUri(host As String, port As Integer, remoteFolder As String, Optional fileName As String = Nothing) As Uri
        Dim requestPath As String = remoteFolder
        If Not String.IsNullOrWhiteSpace(fileName) Then
            requestPath = requestPath & "/" & Uri.EscapeDataString(fileName)
        End If

        Dim builder As New UriBuilder("ftp", host, port, requestPath)
        Return builder.Uri
    End Function

    ''' <summary>
    ''' EnableSsl turns the request into explicit FTPS, and binary mode keeps bytes unchanged.
    ''' KeepAlive False closes the control connection after each request, so every test step
    ''' connects anew. Both timeouts are 15000 ms, so a silent server fails the step after 15
    ''' seconds.
    ''' </summary>
    Private Function CreateFtpRequest(host As String, port As Integer, userName As String, password As String, remoteFolder As String, method As String, useTls As Boolean, Optional fileName As String = Nothing) As FtpWebRequest
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(BuildFtpUri(host, port, remoteFolder, fileName)), FtpWebRequest)
        request.Method = method
        request.Credentials = New NetworkCredential(userName, password)
        request.EnableSsl = useTls
        request.UseBinary = True
        request.KeepAlive = False
        request.Timeout = 15000
        request.ReadWriteTimeout = 15000
        Return request
    End Function

    ''' <summary>
    ''' Only success matters here. GetResponse throws a WebException on failure, and the listing
    ''' itself is never read.
    ''' </summary>
    Private Sub FtpListDirectory(host As String, port As Integer, userName As String, password As String, remoteFolder As String, useTls As Boolean)
        Dim request As FtpWebRequest = CreateFtpRequest(host, port, userName, password, remoteFolder, WebRequestMethods.Ftp.ListDirectory, useTls, Nothing)
        Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' ContentLength is set before the stream opens. The upload completes only when the response is
    ''' fetched after the request stream has been closed.
    ''' </summary>
    Private Sub FtpUploadFile(host As String, port As Integer, userName As String, password As String, remoteFolder As String, fileName As String, content As Byte(), useTls As Boolean)
        Dim request As FtpWebRequest = CreateFtpRequest(host, port, userName, password, remoteFolder, WebRequestMethods.Ftp.UploadFile, useTls, fileName)
        request.ContentLength = content.Length

        Using requestStream As IO.Stream = request.GetRequestStream()
            requestStream.Write(content, 0, content.Length)
        End Using

        Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the file named by the URI. As with the other FTP calls, failure surfaces as a
    ''' WebException from GetResponse.
    ''' </summary>
    Private Sub FtpDeleteFile(host As String, port As Integer, userName As String, password As String, remoteFolder As String, fileName As String, useTls As Boolean)
        Dim request As FtpWebRequest = CreateFtpRequest(host, port, userName, password, remoteFolder, WebRequestMethods.Ftp.DeleteFile, useTls, fileName)
        Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' A null buffer is a no-op. ZeroMemory overwrites the given array in place and nothing else.
    ''' </summary>
    Private Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then
            Return
        End If

        System.Security.Cryptography.CryptographicOperations.ZeroMemory(buffer)
    End Sub

    ''' <summary>
    ''' The button stays disabled until Finally, so runs cannot overlap. Validation errors are
    ''' thrown as exceptions and shown through MarkOpenStepAsFailed on the connect step. The SFTP
    ''' branch returns early, but Finally still re-enables the button. For FTP/FTPS, the network
    ''' calls run on the thread pool, and the code after each Await continues on the UI thread,
    ''' where SetStep may touch controls.
    ''' </summary>
    Private Async Sub TestOnlineConnection_Click(sender As Object, e As RoutedEventArgs)
        ResetOnlineTestState()
        btnTestOnlineConnection.IsEnabled = False
        txtSettingsStatus.Text = "Online-Test läuft..."

        Try
            Dim host As String = NormalizeHost(txtOnlineHost.Text)
            Dim port As Integer = ParsePort(txtOnlinePort.Text)
            Dim userName As String = txtOnlineUserName.Text.Trim()
            Dim password As String = pwdOnlinePassword.Password
            Dim sshPrivateKeyPath As String = NormalizeLocalPath(txtSshPrivateKeyPath.Text)
            Dim sshPrivateKeyPassphrase As String = pwdSshPrivateKeyPassphrase.Password
            Dim protocol As String = GetSelectedProtocol()
            Dim remoteFolder As String = If(protocol = "SFTP", NormalizeSftpRemoteFolder(txtRemoteFolder.Text), NormalizeRemoteFolder(txtRemoteFolder.Text))

            If String.IsNullOrWhiteSpace(host) Then
                Throw New InvalidOperationException("Serveradresse fehlt.")
            End If

            If String.IsNullOrWhiteSpace(userName) Then
                Throw New InvalidOperationException("Benutzername fehlt.")
            End If

            ' Checks the radio directly. This is equivalent to protocol = "SFTP", since
            ' GetSelectedProtocol reads the same radio first.
            If rbProtocolSftp.IsChecked = True Then
                If String.IsNullOrWhiteSpace(password) AndAlso String.IsNullOrWhiteSpace(sshPrivateKeyPath) Then
                    Throw New InvalidOperationException("Für SFTP wird ein Passwort oder ein SSH-Schlüssel benötigt.")
                End If

                If Not String.IsNullOrWhiteSpace(sshPrivateKeyPath) AndAlso Not IO.File.Exists(sshPrivateKeyPath) Then
                    Throw New IO.FileNotFoundException("Die SSH-Schlüsseldatei wurde nicht gefunden.", sshPrivateKeyPath)
                End If
            Else
                If String.IsNullOrWhiteSpace(password) Then
                    Throw New InvalidOperationException("Passwort fehlt.")
                End If
            End If

            ' Normalized values are shown before any network access so the user sees what is
            ' actually used.
            txtRemoteFolder.Text = remoteFolder
            txtSshPrivateKeyPath.Text = sshPrivateKeyPath

            If protocol = "SFTP" Then
                Dim testSucceeded As Boolean = Await TestSftpConnectionAsync(host, port, userName, password, sshPrivateKeyPath, sshPrivateKeyPassphrase, remoteFolder)
                txtSettingsStatus.Text = If(testSucceeded, "Online-Test erfolgreich", "Online-Test fehlgeschlagen")
                Return
            End If

            ' IsChecked is True only for FTPS, so plain FTP runs without TLS.
            Dim useTls As Boolean = CBool(rbProtocolFtps.IsChecked)
            ' The name includes the UTC time to the second, so test files from different runs
            ' rarely collide. The content carries a round-trip ("O") UTC timestamp.
            Dim testFileName As String = "heimdall_online_test_" & DateTime.UtcNow.ToString("yyyyMMdd_HHmmss") & ".txt"
            Dim testContent As Byte() = Text.Encoding.UTF8.GetBytes("Heimdall Online-Test " & DateTime.UtcNow.ToString("O"))

            SetStep(txtOnlineTestConnect, "1. Verbinden: läuft...", Nothing)
            ' A failing step throws into the Catch, so later steps never start and their dots stay
            ' idle. If the upload succeeds but the delete fails, the test file stays on the
            ' server.
            Await Task.Run(Sub() FtpListDirectory(host, port, userName, password, remoteFolder, useTls))
            SetStep(txtOnlineTestConnect, "1. Verbinden: erfolgreich", True)

            SetStep(txtOnlineTestWrite, "2. Schreiben: läuft...", Nothing)
            Await Task.Run(Sub() FtpUploadFile(host, port, userName, password, remoteFolder, testFileName, testContent, useTls))
            SetStep(txtOnlineTestWrite, "2. Schreiben: erfolgreich", True)

            SetStep(txtOnlineTestDelete, "3. Löschen: läuft...", Nothing)
            Await Task.Run(Sub() FtpDeleteFile(host, port, userName, password, remoteFolder, testFileName, useTls))
            SetStep(txtOnlineTestDelete, "3. Löschen: erfolgreich", True)

            txtSettingsStatus.Text = "Online-Test erfolgreich"
        Catch ex As Exception
            MarkOpenStepAsFailed(ex.Message)
            txtSettingsStatus.Text = "Online-Test fehlgeschlagen"
        Finally
            btnTestOnlineConnection.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs only connect and disconnect; writing and deleting are not tried for SFTP. Every error
    ''' is turned into a message inside the background task, so nothing is thrown from there, and
    ''' False signals failure. Disconnect errors are ignored, and the client is disposed whenever it
    ''' implements IDisposable.
    ''' </summary>
    Private Async Function TestSftpConnectionAsync(host As String, port As Integer, userName As String, password As String, privateKeyPath As String, privateKeyPassphrase As String, remoteFolder As String) As Task(Of Boolean)
        SetStep(txtOnlineTestConnect, "1. Verbinden: läuft...", Nothing)

        Dim errorMessage As String = Await Task.Run(Function()
                                                        Dim sftpClient As Object = Nothing

                                                        Try
                                                            sftpClient = CreateSftpClient(host, port, userName, password, privateKeyPath, privateKeyPassphrase)
                                                            InvokeObject(sftpClient, "Connect")
                                                            Return Nothing
                                                        Catch ex As Exception
                                                            ' The message is built on the background thread,
                                                            ' which works because BuildOnlineTestErrorMessage
                                                            ' reads no controls.
                                                            Return BuildOnlineTestErrorMessage(ex, "SFTP")
                                                        Finally
                                                            If sftpClient IsNot Nothing Then
                                                                Try
                                                                    InvokeObject(sftpClient, "Disconnect")
                                                                Catch
                                                                End Try

                                                                Dim disposableClient As IDisposable = TryCast(sftpClient, IDisposable)
                                                                If disposableClient IsNot Nothing Then
                                                                    disposableClient.Dispose()
                                                                End If
                                                            End If
                                                        End Try
                                                    End Function)

        If Not String.IsNullOrWhiteSpace(errorMessage) Then
            ' RemoveStepPrefix reduces this text to errorMessage, which becomes the status. The
            ' neutral calls below return before touching the status, so that message stays
            ' visible.
            SetStep(txtOnlineTestConnect, "1. Verbinden: fehlgeschlagen - " & errorMessage, False)
            SetStep(txtOnlineTestWrite, "2. Schreiben: nicht ausgeführt", False, neutral:=True)
            SetStep(txtOnlineTestDelete, "3. Löschen: nicht ausgeführt", False, neutral:=True)
            Return False
        End If

        SetStep(txtOnlineTestConnect, "1. Verbinden: erfolgreich", True)
        ' For neutral calls only the dot is updated, so these texts never appear on screen. Both
        ' steps simply show as idle.
        SetStep(txtOnlineTestWrite, "2. Schreiben: bei SFTP nicht im Schnelltest ausgeführt", False, neutral:=True)
        SetStep(txtOnlineTestDelete, "3. Löschen: bei SFTP nicht im Schnelltest ausgeführt", False, neutral:=True)
        Return True
    End Function

End Class
