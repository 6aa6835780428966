' A WPF user control for managing profile files in the profiles directory. It lists them, creates
' new password-protected profiles, and edits the name and description of the logged-in profile
' using the session's root secret. It also imports and exports profiles by file copy and deletes
' them after the user types the profile name to confirm. Mode state (_isEditMode and the _loaded*
' fields) decides whether the save button creates or updates. Every change funnels into
' UpdateEditorState, which re-runs GetStartMissingReason to enable buttons and set the inline
' status. _isApplyingMode mutes the input-change handler while the mode methods fill the text
' boxes in code, and a capped, newest-first log records each action.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Help

''' <summary>
''' Interaktionslogik für RegisterView.xaml
''' </summary>
Partial Public Class RegisterView
    Inherits UserControl

    ''' <summary>
    ''' AddLog inserts at the top and trims from the bottom, so when a 201st entry arrives the
    ''' oldest one is dropped.
    ''' </summary>
    Private Const MaxLogEntries As Integer = 200
    ''' <summary>
    ''' LoadProfiles filters the directory listing with this extension; the import and export
    ''' dialogs use the same pattern as a literal filter.
    ''' </summary>
    Private Const ProfileExtension As String = ".hpf"

    ''' <summary>
    ''' One row of the profile list. FullPath is the key for reselecting items and matching the
    ''' active profile, and DisplayName is the text the delete confirmation must match exactly.
    ''' </summary>
    Private Class ProfileListItem
        Public Property DisplayName As String
        Public Property FileName As String
        Public Property FullPath As String
        ''' <summary>
        ''' Computed once in LoadProfiles by comparing paths case-insensitively with the session's
        ''' current profile path; btnPrepareDeleteProfile_Click refuses items where it is true.
        ''' </summary>
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Bound as ItemsSource in the constructor. LoadProfiles clears and refills it, so the
    ''' selection is lost on each reload unless TrySelectProfileByPath restores it.
    ''' </summary>
    Private ReadOnly _profiles As New ObservableCollection(Of ProfileListItem)

    ''' <summary>
    ''' True means the editor shows the logged-in profile and saving goes to
    ''' SaveActiveProfileChanges; False means a new profile is created with password fields.
    ''' </summary>
    Private _isEditMode As Boolean = False
    ''' <summary>
    ''' True only while TryEnterEditModeFromActiveProfile or EnterCreateMode writes into the inputs,
    ''' so CreateInputChanged ignores those change events; both methods reset it in Finally.
    ''' </summary>
    Private _isApplyingMode As Boolean = False
    ''' <summary>
    ''' Path the edit mode was loaded from. SaveActiveProfileChanges refuses to save when the
    ''' session path no longer equals it; it is Nothing in create mode.
    ''' </summary>
    Private _loadedProfilePath As String = Nothing
    ''' <summary>
    ''' Trimmed values as loaded. GetStartMissingReason compares the trimmed inputs against them
    ''' ordinally to detect "no changes", and SaveActiveProfileChanges uses them as rollback values.
    ''' </summary>
    Private _loadedProfileName As String = String.Empty
    Private _loadedProfileDescription As String = String.Empty
    ' Zuletzt geklickter Hilfe-Button, damit nach dem Schließen der Slider
    ' zugänglich zum Button zurückfokussiert werden kann.
    Private _lastHelpButton As Button = Nothing
    ' -- Kontext-Hilfe (HelpSlider) --
    ' Gemeinsame Logik: rechten Slider einblenden, Hilfetext laden.
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        ' TryCast yields Nothing when the sender is not a Button, and RegisterHelpSlider_Closed
        ' then skips refocusing.
        _lastHelpButton = TryCast(sender, Button)
        Me.RegisterHelpSlider.ShowHelp(relativeJsonPath)
    End Sub


#Region "Help"
    ' Jeder Hilfe-Button ruft den gleichen Slider mit seinem JSON-Pfad auf.
    Private Sub ProfileOverviewHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Profiles/Profiluebersicht.json")
    End Sub

    Private Sub ImportExportHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Profiles/ImportUndExport.json")
    End Sub

    Private Sub ProfileEditorHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Profiles/ProfilAnlegenUndBearbeiten.json")
    End Sub

    Private Sub ProfilePasswordHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Profiles/Profilpasswort.json")
    End Sub

    Private Sub DeleteProfileHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OpenContextHelp(sender, "Profiles/ProfilLoeschen.json")
    End Sub

    ' Nach dem Schließen des Sliders den Fokus an zuletzt geklickten Button zurückgeben.
    Private Sub RegisterHelpSlider_Closed(sender As Object, e As EventArgs)
        ' Only the last opened help button is remembered, so several openings without closing
        ' refocus just the most recent one.
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Order matters: controls exist after InitializeComponent, the list is bound before
    ''' LoadProfiles fills it, and the mode is chosen afterwards so TrySelectProfileByPath can find
    ''' the active item.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()

        lstProfiles.ItemsSource = _profiles
        LoadProfiles()

        ' A session with a profile path opens in edit mode, and if that profile cannot be loaded
        ' the view falls back to create mode with cleared inputs. Without a session, create mode
        ' keeps whatever the inputs already hold.
        If SessionManager.IsLoggedIn AndAlso Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            If Not TryEnterEditModeFromActiveProfile() Then
                EnterCreateMode(clearInputs:=True)
            End If
        Else
            EnterCreateMode(clearInputs:=False)
        End If

        ' Set last, so these overwrite the footer messages written by LoadProfiles and the mode
        ' methods.
        SetFooterStatus("Bereit.")
        AddLog("Bereit.")
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnRefreshProfiles, "Profile aktualisieren", "Lädt die Liste der verfügbaren Heimdall-Profile neu.")
        SetHeimdallToolTip(lstProfiles, "Profil auswählen", "Wähle ein Profil aus, um es zu exportieren oder zu entfernen. Das aktuell angemeldete Profil ist gekennzeichnet.")
        SetHeimdallToolTip(btnImportProfile, "Profil importieren", "Übernimmt eine vorhandene Heimdall-Profildatei in die lokale Profilliste.")
        SetHeimdallToolTip(btnExportProfile, "Profil exportieren", "Speichert eine Kopie des ausgewählten Profils an einem frei gewählten Ort.")
        SetHeimdallToolTip(btnPrepareDeleteProfile, "Profil löschen", "Bereitet das endgültige Löschen des ausgewählten Profils vor. Das aktuell angemeldete Profil kann nicht gelöscht werden.")
        SetHeimdallToolTip(txtDeleteConfirm, "Löschen bestätigen", "Gib den Profilnamen exakt ein, um die Schaltfläche zum endgültigen Löschen freizugeben.")
        SetHeimdallToolTip(btnDeleteProfile, "Profil endgültig löschen", "Löscht die ausgewählte Profildatei dauerhaft. Andere Tresor- oder Datendateien werden dadurch nicht automatisch gelöscht.")
        SetHeimdallToolTip(btnClearLog, "Protokoll leeren", "Entfernt alle Einträge aus dem sichtbaren Protokoll dieser Ansicht.")
        SetHeimdallToolTip(txtUserName, "Profilname", "Name des Profils. Beim Speichern wird daraus auch der Name der Profildatei abgeleitet.")
        SetHeimdallToolTip(txtProfileDescription, "Beschreibung", "Optionale Beschreibung des Profils. Sie wird verschlüsselt im Profil gespeichert.")
        SetHeimdallToolTip(pwdPassword, "Profilpasswort", "Schützt das neue Profil. Dieses Passwort wird für die Anmeldung am Profil benötigt.")
        SetHeimdallToolTip(pwdPasswordRepeat, "Profilpasswort wiederholen", "Wiederhole das Profilpasswort, um Eingabefehler auszuschließen.")
        SetHeimdallToolTip(btnSwitchProfileMode, "Ansicht wechseln", "Wechselt zwischen dem aktuell angemeldeten Profil und der Erstellung eines neuen Profils.")
        SetHeimdallToolTip(btnCreateUser, "Profil speichern", "Erstellt ein neues Profil oder speichert Änderungen am aktuell angemeldeten Profil.")
    End Sub

    ''' <summary>
    ''' A Nothing element is skipped. TryFindResource returns Nothing for a missing key, so TryCast
    ''' leaves the Style unset and the default look applies.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Exit Sub

        Dim tooltipPanel As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim bodyBlock As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 6, 0, 0),
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 380
        }

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        bodyBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        tooltipPanel.Children.Add(titleBlock)
        tooltipPanel.Children.Add(bodyBlock)
        element.ToolTip = New ToolTip() With {.Content = tooltipPanel}
        ' Lets the tooltip appear even while UpdateEditorState has the control disabled, for
        ' example Export without a selection.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        ' Found by name at runtime, so the method does nothing when no such footer element exists.
        Dim footerVersion = TryCast(FindName("txtFooterVersion"), TextBlock)
        If footerVersion Is Nothing Then Exit Sub

        ' GetEntryAssembly can return Nothing, for instance when not started from a managed entry
        ' point, so the executing assembly is used instead.
        Dim appAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
        If appAssembly Is Nothing Then appAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim appVersion As Version = appAssembly.GetName().Version
        footerVersion.Text = If(appVersion Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(appVersion))
    End Sub

    Private Shared Function FormatDisplayVersion(versionInfo As Version) As String
        If versionInfo Is Nothing Then Return ""

        Dim result As String = versionInfo.Major.ToString() & "." & versionInfo.Minor.ToString()
        If versionInfo.Build > 0 OrElse versionInfo.Revision > 0 Then
            result &= "." & Math.Max(0, versionInfo.Build).ToString()
        End If

        If versionInfo.Revision > 0 Then
            result &= "." & versionInfo.Revision.ToString()
        End If

        Return result
    End Function

#Region "Page Events"
    ''' <summary>
    ''' Reloading drops the selection, so in edit mode the loaded profile is highlighted again.
    ''' </summary>
    Private Sub btnRefreshProfiles_Click(sender As Object, e As RoutedEventArgs)
        LoadProfiles()

        If _isEditMode Then
            TrySelectProfileByPath(_loadedProfilePath)
        End If

        SetInlineStatus("Profile aktualisiert.")
        AddLog("Profile aktualisiert.")
    End Sub

    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        ' The log restarts with one entry; AddLog then replaces the hint text with that entry's
        ' text.
        lstLog.Items.Clear()
        txtLogHint.Text = "Protokoll geleert."
        SetInlineStatus("Protokoll geleert.")
        AddLog("Bereit.")
    End Sub

    ''' <summary>
    ''' Acts as a toggle. From edit mode it goes to create mode with cleared inputs; from create
    ''' mode it returns to edit mode only when a session exists, and EnterCreateMode collapses this
    ''' button otherwise.
    ''' </summary>
    Private Sub btnSwitchProfileMode_Click(sender As Object, e As RoutedEventArgs)
        ClearCreateHint()
        ClearDeleteHint()

        If _isEditMode Then
            EnterCreateMode(clearInputs:=True)
            Exit Sub
        End If

        If SessionManager.IsLoggedIn AndAlso Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            If Not TryEnterEditModeFromActiveProfile() Then
                ShowCreateHint("Das aktive Profil konnte nicht zum Bearbeiten geladen werden.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any selection change cancels a pending delete confirmation, so the typed confirmation always
    ''' belongs to the currently selected item.
    ''' </summary>
    Private Sub lstProfiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selectedItem As ProfileListItem = TryCast(lstProfiles.SelectedItem, ProfileListItem)

        ClearDeleteHint()
        ResetDeleteConfirm()

        If selectedItem Is Nothing Then
            UpdateEditorState()
            Exit Sub
        End If

        ' UpdateEditorState runs afterwards in both branches and rewrites the inline status from
        ' the validation result.
        If Not _isEditMode Then

            SetInlineStatus("Profil ausgewählt: " & selectedItem.DisplayName)
        End If

        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' One button serves both modes; _isEditMode picks the path.
    ''' </summary>
    Private Sub btnCreateUser_Click(sender As Object, e As RoutedEventArgs)
        If _isEditMode Then
            SaveActiveProfileChanges()
            Exit Sub
        End If

        CreateNewProfile()
    End Sub

    ''' <summary>
    ''' Validates via GetStartMissingReason, which also checks matching passwords and an existing
    ''' file. It then derives the file name, checks existence again at write time, writes the file,
    ''' clears the inputs and reloads the list.
    ''' </summary>
    Private Sub CreateNewProfile()
        ClearCreateHint()
        ClearDeleteHint()

        Dim profileName As String = txtUserName.Text.Trim()
        Dim profileDescription As String = txtProfileDescription.Text.Trim()
        Dim password As String = pwdPassword.Password
        Dim passwordRepeat As String = pwdPasswordRepeat.Password

        Dim missing = GetStartMissingReason()
        If Not String.IsNullOrWhiteSpace(missing) Then
            ShowCreateHint(missing)
            SetInlineStatus(missing)
            Exit Sub
        End If

        Try
            Dim profilesDirectory As String = GetProfilesDirectory()
            ' Has no effect when the directory already exists.
            Directory.CreateDirectory(profilesDirectory)

            Dim profileFileName As String = ProfileFileService.BuildProfileFileName(profileName)
            ' An empty result means the name cannot become a file name; GetStartMissingReason
            ' checks the same, and this repeats the check at write time.
            If String.IsNullOrWhiteSpace(profileFileName) Then
                ShowCreateHint("Der Profilname ist ungültig.")
                SetInlineStatus("Profilname ungültig.")
                AddLog("Fehler: Profilname ungültig.")
                Exit Sub
            End If

            Dim filePath As String = Path.Combine(profilesDirectory, profileFileName)

            ' Checked again here because validation last ran on an input change, not at the moment
            ' of writing.
            If File.Exists(filePath) Then
                ShowCreateHint("Dieses Profil existiert bereits.")
                SetInlineStatus("Profil existiert bereits.")
                AddLog("Fehler: Profil existiert bereits: " & profileName)
                Exit Sub
            End If

            ProfileFileService.CreateNewProfileFile(profileName, profileDescription, password, filePath)
            ' Inputs are cleared only after a successful write; on an exception the typed values
            ' stay so the user can retry.
            txtUserName.Clear()
            txtProfileDescription.Clear()
            pwdPassword.Clear()
            pwdPasswordRepeat.Clear()
            LoadProfiles()

            SetInlineStatus("Profil erstellt: " & profileName)
            SetFooterStatus("Profil erstellt.")
            AddLog("Profil erstellt: " & profileName)
            UpdateEditorState()
        Catch ex As System.Exception
            ShowCreateHint("Fehler beim Erstellen: " & ex.Message)
            SetInlineStatus("Fehler beim Erstellen.")
            AddLog("Fehler beim Erstellen: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the guards, then rewrites the metadata with the root secret, which may rename the file,
    ''' then updates the session. If the session update throws, the file is written back to the
    ''' previous name and description and the error goes to the outer Catch.
    ''' </summary>
    Private Sub SaveActiveProfileChanges()
        ClearCreateHint()
        ClearDeleteHint()

        ' All three must be present; _loadedProfilePath is empty whenever edit mode was never
        ' entered.
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) OrElse String.IsNullOrWhiteSpace(_loadedProfilePath) Then
            ShowCreateHint("Kein aktives Profil zum Bearbeiten geladen.")
            SetInlineStatus("Kein aktives Profil geladen.")
            Exit Sub
        End If

        ' If the session now points at another file, the loaded state is stale and nothing is
        ' written.
        If Not String.Equals(SessionManager.CurrentProfilePath, _loadedProfilePath, StringComparison.OrdinalIgnoreCase) Then
            ShowCreateHint("Das aktive Profil hat sich geändert. Bitte Profilansicht neu öffnen.")
            SetInlineStatus("Aktives Profil wurde gewechselt.")
            Exit Sub
        End If

        Dim missing = GetStartMissingReason()
        If Not String.IsNullOrWhiteSpace(missing) Then
            ShowCreateHint(missing)
            SetInlineStatus(missing)
            Exit Sub
        End If

        Dim profileName As String = txtUserName.Text.Trim()
        Dim profileDescription As String = txtProfileDescription.Text.Trim()
        ' Snapshot taken before any change, because the _loaded* fields are only overwritten after
        ' both the file and session updates succeed; these values are the rollback target.
        Dim previousProfilePath As String = _loadedProfilePath
        Dim previousProfileName As String = _loadedProfileName
        Dim previousProfileDescription As String = _loadedProfileDescription
        Dim rootSecret As Byte() = Nothing
        Dim newProfilePath As String = Nothing
        Dim errorMessage As String = Nothing

        Try
            ' The Finally block zeroes this buffer on every exit, including the early Exit Sub and
            ' exceptions.
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                ShowCreateHint("Der Profil-Schlüssel ist nicht verfügbar.")
                SetInlineStatus("Profil konnte nicht gespeichert werden.")
                Exit Sub
            End If

            ' newProfilePath and errorMessage are filled by the call; the new path can differ from
            ' the old one when the new name yields another file name.
            If Not ProfileFileService.UpdateProfileMetadata(previousProfilePath, rootSecret, profileName, profileDescription, newProfilePath, errorMessage) Then
                ShowCreateHint("Profil konnte nicht gespeichert werden: " & errorMessage)
                SetInlineStatus("Profiländerungen konnten nicht gespeichert werden.")
                AddLog("Fehler beim Speichern des Profils: " & errorMessage)
                Exit Sub
            End If

            Try
                SessionManager.UpdateCurrentProfileMetadata(profileName, newProfilePath)
            Catch sessionEx As System.Exception

                Dim rollbackPath As String = Nothing
                Dim rollbackError As String = Nothing
                ' Writes the file at its new path back to the previous name and description;
                ' rollbackPath and rollbackError receive that call's outputs.
                ProfileFileService.UpdateProfileMetadata(newProfilePath, rootSecret, previousProfileName, previousProfileDescription, rollbackPath, rollbackError)

                Throw New InvalidOperationException("Profildatei wurde aktualisiert, die laufende Sitzung konnte aber nicht übernommen werden. " & sessionEx.Message, sessionEx)
            End Try

            ' Auto-login and last-profile state are moved while both paths are still known. Only
            ' then are the fields updated, the list reloaded and reselected, and the main window
            ' refreshed.
            UpdateLocalUiStateAfterProfileRename(previousProfilePath, newProfilePath)
            _loadedProfilePath = newProfilePath
            _loadedProfileName = profileName
            _loadedProfileDescription = profileDescription
            LoadProfiles()
            TrySelectProfileByPath(newProfilePath)

            NotifyMainWindowProfileChanged()
            SetInlineStatus("Profiländerungen gespeichert.")
            SetFooterStatus("Profil aktualisiert.")
            AddLog("Profil aktualisiert: " & profileName)

            UpdateEditorState()

        Catch ex As System.Exception
            ShowCreateHint("Fehler beim Speichern: " & ex.Message)
            SetInlineStatus("Profiländerungen konnten nicht gespeichert werden.")
            AddLog("Fehler beim Speichern des Profils: " & ex.Message)
        Finally
            SecureZeroSafe(rootSecret)
        End Try
    End Sub


    ''' <summary>
    ''' Returns False without switching modes when there is no session, the secret is empty, the
    ''' payload fails to load or an exception occurs. The mode fields change only after a successful
    ''' load, and Finally resets _isApplyingMode, zeroes the secret and recomputes the editor on
    ''' every path.
    ''' </summary>
    Private Function TryEnterEditModeFromActiveProfile() As Boolean
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then Return False

        Dim rootSecret As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then Return False

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, failureReason) Then
                AddLog("Aktives Profil konnte nicht zum Bearbeiten geladen werden: " & failureReason)
                Return False
            End If

            ' _isEditMode is set first so the final UpdateEditorState compares the inputs with the
            ' loaded values and reports an unchanged profile.
            _isApplyingMode = True
            _isEditMode = True
            _loadedProfilePath = SessionManager.CurrentProfilePath
            ' A missing name or description becomes empty and is trimmed like the inputs in
            ' GetStartMissingReason, so an untouched form yields "Keine Änderungen vorhanden.".
            _loadedProfileName = If(payload.ProfileName, String.Empty).Trim()
            _loadedProfileDescription = If(payload.ProfileDescription, String.Empty).Trim()

            txtUserName.Text = _loadedProfileName
            txtProfileDescription.Text = _loadedProfileDescription
            pwdPassword.Clear()
            pwdPasswordRepeat.Clear()

            txtProfileSectionTitle.Text = "Aktives Profil"
            txtProfileSectionSubtitle.Text = "Name und Beschreibung des aktuell angemeldeten Profils."
            ' Editing covers only name and description, so the password inputs are hidden.
            pnlCreatePasswordFields.Visibility = Visibility.Collapsed
            btnSwitchProfileMode.Visibility = Visibility.Visible
            btnSwitchProfileMode.Content = "+ Neues Profil"
            btnCreateUser.Content = "Änderungen speichern"

            ' Selecting the item raises SelectionChanged, which also resets any delete
            ' confirmation.
            TrySelectProfileByPath(_loadedProfilePath)
            SetFooterStatus("Aktives Profil geladen.")
            Return True

        Catch ex As System.Exception
            AddLog("Aktives Profil konnte nicht geladen werden: " & ex.Message)
            Return False
        Finally
            _isApplyingMode = False
            SecureZeroSafe(rootSecret)
            UpdateEditorState()
        End Try
    End Function

    ''' <summary>
    ''' clearInputs False keeps the typed text, as at startup without a session. The switch button
    ''' is offered as "Abbrechen" only when a session exists to return to.
    ''' </summary>
    Private Sub EnterCreateMode(clearInputs As Boolean)
        _isApplyingMode = True

        Try
            _isEditMode = False
            _loadedProfilePath = Nothing
            _loadedProfileName = String.Empty
            _loadedProfileDescription = String.Empty

            If clearInputs Then
                txtUserName.Clear()
                txtProfileDescription.Clear()
                pwdPassword.Clear()
                pwdPasswordRepeat.Clear()
            End If

            txtProfileSectionTitle.Text = "Neues Profil"
            txtProfileSectionSubtitle.Text = "Ein neues Heimdall-Profil mit eigenem Namen und Profilpasswort anlegen."
            pnlCreatePasswordFields.Visibility = Visibility.Visible
            btnCreateUser.Content = "Profil erstellen"

            If SessionManager.IsLoggedIn AndAlso Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
                btnSwitchProfileMode.Visibility = Visibility.Visible
                btnSwitchProfileMode.Content = "Abbrechen"
            Else
                btnSwitchProfileMode.Visibility = Visibility.Collapsed
            End If

            ClearCreateHint()
            SetFooterStatus("Neues Profil.")
        Finally
            _isApplyingMode = False
            UpdateEditorState()
        End Try
    End Sub

    ''' <summary>
    ''' Copies the chosen file unchanged into the profiles directory under its own file name;
    ''' LoadProfiles then lists it.
    ''' </summary>
    Private Sub btnImportProfile_Click(sender As Object, e As RoutedEventArgs)
        ClearCreateHint()
        ClearDeleteHint()

        Try
            Dim importDialog As New OpenFileDialog With {
                .Title = "Heimdall-Profil importieren",
                .Filter = "Heimdall-Profile (*.hpf)|*.hpf",
                .Multiselect = False
            }

            If importDialog.ShowDialog() <> True Then
                SetInlineStatus("Import abgebrochen.")
                AddLog("Import abgebrochen.")
                Exit Sub
            End If

            Dim profilesDirectory As String = GetProfilesDirectory()
            Directory.CreateDirectory(profilesDirectory)

            ' Only the source's file name is kept; a file of that name already in the directory
            ' stops the import rather than being replaced.
            Dim destinationPath As String = Path.Combine(profilesDirectory, Path.GetFileName(importDialog.FileName))

            If File.Exists(destinationPath) Then
                SetInlineStatus("Import abgebrochen: Profil existiert bereits.")
                AddLog("Fehler: Import abgebrochen, Profil existiert bereits.")
                Exit Sub
            End If

            File.Copy(importDialog.FileName, destinationPath)
            LoadProfiles()

            SetInlineStatus("Profil erfolgreich importiert.")
            SetFooterStatus("Profil importiert.")
            AddLog("Profil importiert: " & Path.GetFileName(importDialog.FileName))
        Catch ex As System.Exception
            SetInlineStatus("Fehler beim Import.")
            AddLog("Fehler beim Import: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected profile file as is to a user-chosen location; overwrite is allowed
    ''' because the save dialog has already let the user pick that target.
    ''' </summary>
    Private Sub btnExportProfile_Click(sender As Object, e As RoutedEventArgs)
        ClearCreateHint()
        ClearDeleteHint()

        Dim selectedItem As ProfileListItem = TryCast(lstProfiles.SelectedItem, ProfileListItem)
        If selectedItem Is Nothing Then
            SetInlineStatus("Bitte zuerst ein Profil auswählen.")
            AddLog("Fehler: Export ohne ausgewähltes Profil.")
            Exit Sub
        End If

        Try
            Dim exportDialog As New SaveFileDialog With {
                .Title = "Heimdall-Profil exportieren",
                .Filter = "Heimdall Profile (*.hpf)|*.hpf",
                .FileName = selectedItem.FileName
            }

            If exportDialog.ShowDialog() <> True Then
                SetInlineStatus("Export abgebrochen.")
                AddLog("Export abgebrochen.")
                Exit Sub
            End If

            File.Copy(selectedItem.FullPath, exportDialog.FileName, overwrite:=True)

            SetInlineStatus("Profil erfolgreich exportiert.")
            SetFooterStatus("Profil exportiert.")
            AddLog("Profil exportiert nach: " & exportDialog.FileName)
        Catch ex As System.Exception
            SetInlineStatus("Fehler beim Export.")
            AddLog("Fehler beim Export: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first step of a two-step delete. It shows the confirmation panel with the expected name
    ''' and keeps the final button disabled until txtDeleteConfirm_TextChanged sees an exact match;
    ''' the active profile is refused.
    ''' </summary>
    Private Sub btnPrepareDeleteProfile_Click(sender As Object, e As RoutedEventArgs)
        ClearCreateHint()
        ClearDeleteHint()

        Dim selectedItem As ProfileListItem = TryCast(lstProfiles.SelectedItem, ProfileListItem)
        If selectedItem Is Nothing Then
            ShowDeleteHint("Bitte zuerst ein Profil auswählen.")
            SetInlineStatus("Kein Profil zum Löschen ausgewählt.")
            AddLog("Fehler: Löschen ohne ausgewähltes Profil.")
            Exit Sub
        End If

        If selectedItem.IsActive Then
            ShowDeleteHint("Das aktuell angemeldete Profil kann während der laufenden Sitzung nicht gelöscht werden. Bitte zuerst abmelden.")
            SetInlineStatus("Aktives Profil kann nicht gelöscht werden.")
            Exit Sub
        End If

        txtDeleteConfirm.Clear()
        txtDeleteExpectedName.Text = "Erwarteter Profilname: " & selectedItem.DisplayName
        bdDeleteConfirmPanel.Visibility = Visibility.Visible
        btnDeleteProfile.IsEnabled = False

        SetInlineStatus("Zum endgültigen Löschen den Profilnamen bestätigen.")
        AddLog("Löschen vorbereitet für Profil: " & selectedItem.DisplayName)
    End Sub

    ''' <summary>
    ''' Trimmed input must equal DisplayName ordinally. For a profile shown as "Work", " Work "
    ''' enables the button but "work" does not.
    ''' </summary>
    Private Sub txtDeleteConfirm_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim selectedItem As ProfileListItem = TryCast(lstProfiles.SelectedItem, ProfileListItem)
        If selectedItem Is Nothing Then
            btnDeleteProfile.IsEnabled = False
            Exit Sub
        End If

        btnDeleteProfile.IsEnabled = String.Equals(txtDeleteConfirm.Text.Trim(), selectedItem.DisplayName, StringComparison.Ordinal)
    End Sub

    ''' <summary>
    ''' Re-checks the confirmation at click time and deletes only the profile file itself.
    ''' </summary>
    Private Sub btnDeleteProfile_Click(sender As Object, e As RoutedEventArgs)
        ClearCreateHint()
        ClearDeleteHint()

        Dim selectedItem As ProfileListItem = TryCast(lstProfiles.SelectedItem, ProfileListItem)
        If selectedItem Is Nothing Then
            ShowDeleteHint("Kein Profil ausgewählt.")
            SetInlineStatus("Kein Profil ausgewählt.")
            AddLog("Fehler: Kein Profil ausgewählt.")
            Exit Sub
        End If

        If Not String.Equals(txtDeleteConfirm.Text.Trim(), selectedItem.DisplayName, StringComparison.Ordinal) Then
            ShowDeleteHint("Der eingegebene Profilname stimmt nicht überein.")
            SetInlineStatus("Bestätigung stimmt nicht überein.")
            AddLog("Fehler: Löschbestätigung stimmt nicht überein.")
            Exit Sub
        End If

        Try
            Dim deletedName As String = selectedItem.DisplayName
            ' File.Delete does not throw when the file is already gone, so a vanished file still
            ' counts as deleted.
            File.Delete(selectedItem.FullPath)

            ' The reload clears the list and with it the selection, so the confirmation is reset
            ' first.
            ResetDeleteConfirm()
            LoadProfiles()

            SetInlineStatus("Profil endgültig gelöscht: " & deletedName)
            SetFooterStatus("Profil gelöscht.")
            AddLog("Profil endgültig gelöscht: " & deletedName)
        Catch ex As System.Exception
            ShowDeleteHint("Fehler beim Löschen: " & ex.Message)
            SetInlineStatus("Fehler beim Löschen.")
            AddLog("Fehler beim Löschen: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the list from top-level files with the profile extension. The display name prefers
    ''' the envelope's DisplayName, then its ProfileName, then the file name without extension.
    ''' </summary>
    Private Sub LoadProfiles()
        _profiles.Clear()

        Try
            Dim profilesDirectory As String = GetProfilesDirectory()
            Directory.CreateDirectory(profilesDirectory)

            Dim files As String() = Directory.GetFiles(profilesDirectory, "*" & ProfileExtension, SearchOption.TopDirectoryOnly)

            For Each filePath As String In files
                Dim displayName As String = Path.GetFileNameWithoutExtension(filePath)
                ' Read errors are swallowed per file, so an unreadable profile still appears under
                ' its file name.
                Try
                    Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(filePath)
                    If envelope IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(envelope.DisplayName) Then
                            displayName = envelope.DisplayName.Trim()
                        ElseIf Not String.IsNullOrWhiteSpace(envelope.ProfileName) Then
                            displayName = envelope.ProfileName.Trim()
                        End If
                    End If
                Catch
                End Try
                _profiles.Add(New ProfileListItem With {
                    .DisplayName = displayName,
                    .FileName = Path.GetFileName(filePath),
                    .FullPath = filePath,
                    .IsActive = (SessionManager.IsLoggedIn AndAlso String.Equals(filePath, SessionManager.CurrentProfilePath, StringComparison.OrdinalIgnoreCase))
                })
            Next
            ' Singular only for exactly one: 1 gives "1 Profil", while 0 or 3 give "0 Profile" or
            ' "3 Profile".
            txtProfileCount.Text = _profiles.Count.ToString() & If(_profiles.Count = 1, " Profil", " Profile")
            If _profiles.Count = 0 Then
                SetFooterStatus("Keine Profile gefunden.")
            Else
                SetFooterStatus("Profile geladen.")
            End If
        Catch ex As System.Exception
            ' The list stays empty here because it was cleared before the try.
            txtProfileCount.Text = "0 Profile"
            SetFooterStatus("Fehler beim Laden.")
            AddLog("Fehler beim Laden der Profile: " & ex.Message)
        End Try

        ' Runs after success or failure so the button states match the current list.
        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' Selects the first item whose FullPath matches case-insensitively; with no match the current
    ''' selection stays as it is.
    ''' </summary>
    Private Sub TrySelectProfileByPath(profilePath As String)
        If String.IsNullOrWhiteSpace(profilePath) OrElse lstProfiles Is Nothing Then Exit Sub

        For Each item As ProfileListItem In _profiles
            If String.Equals(item.FullPath, profilePath, StringComparison.OrdinalIgnoreCase) Then
                lstProfiles.SelectedItem = item
                Exit For
            End If
        Next
    End Sub
#End Region

#Region "Editor State"
    ''' <summary>
    ''' Shared handler for the editor inputs; skipped while the mode methods fill the fields in
    ''' code.
    ''' </summary>
    Private Sub CreateInputChanged(sender As Object, e As RoutedEventArgs)
        If Not _isApplyingMode Then
            ClearCreateHint()
            UpdateEditorState()
        End If
    End Sub

    ''' <summary>
    ''' Save is enabled only when GetStartMissingReason returns empty; export and delete preparation
    ''' need a selection, and import is always enabled. Each control is checked for Nothing before
    ''' use.
    ''' </summary>
    Private Sub UpdateEditorState()
        Dim missingReason As String = GetStartMissingReason()
        Dim canStart As Boolean = String.IsNullOrWhiteSpace(missingReason)

        If txtInlineStatus IsNot Nothing Then
            If canStart Then
                txtInlineStatus.Text = If(_isEditMode, "Änderungen können gespeichert werden.", "Alle erforderlichen Angaben sind vollständig.")
            ElseIf _isEditMode AndAlso String.Equals(missingReason, "Keine Änderungen vorhanden.", StringComparison.Ordinal) Then
                txtInlineStatus.Text = "Aktuelles Profil ist unverändert."
            Else
                txtInlineStatus.Text = missingReason
            End If
        End If

        If btnCreateUser IsNot Nothing Then
            btnCreateUser.IsEnabled = canStart
        End If

        Dim selectedItem As ProfileListItem = TryCast(lstProfiles?.SelectedItem, ProfileListItem)
        If btnExportProfile IsNot Nothing Then
            btnExportProfile.IsEnabled = (selectedItem IsNot Nothing)
        End If
        If btnPrepareDeleteProfile IsNot Nothing Then
            btnPrepareDeleteProfile.IsEnabled = (selectedItem IsNot Nothing)
        End If
        If btnImportProfile IsNot Nothing Then
            btnImportProfile.IsEnabled = True
        End If

        UpdateProfileNameHint()
    End Sub

    ''' <summary>
    ''' In edit mode the hint warns of a rename whenever the derived file name differs,
    ''' case-insensitively, from the loaded file's name.
    ''' </summary>
    Private Sub UpdateProfileNameHint()
        If txtProfileNameHint Is Nothing OrElse txtUserName Is Nothing Then Exit Sub

        Dim fileName As String = ProfileFileService.BuildProfileFileName(txtUserName.Text)
        If String.IsNullOrWhiteSpace(fileName) Then
            txtProfileNameHint.Text = "Der Profilname bestimmt auch den Namen der Profildatei."
        ElseIf _isEditMode AndAlso Not String.IsNullOrWhiteSpace(_loadedProfilePath) Then
            If Not String.Equals(Path.GetFileName(_loadedProfilePath), fileName, StringComparison.OrdinalIgnoreCase) Then
                txtProfileNameHint.Text = "Beim Speichern wird auch der Dateiname des Profils angepasst."
            Else
                txtProfileNameHint.Text = "Der Profilname ist sichtbar. Die Beschreibung wird verschlüsselt im Profil gespeichert."
            End If
        Else
            txtProfileNameHint.Text = "Für das neue Profil wird eine eigene Profildatei angelegt. Die Beschreibung wird verschlüsselt gespeichert."
        End If
    End Sub

    ''' <summary>
    ''' Returns the first failing rule's message, or empty when ready. Name and file name are
    ''' checked first; edit mode then needs a session, no conflicting file and an actual change,
    ''' while create mode needs both passwords, matching and no existing file.
    ''' </summary>
    Private Function GetStartMissingReason() As String
        If txtUserName Is Nothing OrElse String.IsNullOrWhiteSpace(txtUserName.Text) Then
            Return "Bitte einen Profilnamen eingeben."
        End If

        Dim profileFileName As String = ProfileFileService.BuildProfileFileName(txtUserName.Text)
        If String.IsNullOrWhiteSpace(profileFileName) Then
            Return "Der Profilname ist ungültig."
        End If

        If _isEditMode Then
            If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(_loadedProfilePath) Then
                Return "Kein aktives Profil zum Bearbeiten geladen."
            End If

            Dim previousProfileDirectory As String = Path.GetDirectoryName(_loadedProfilePath)
            Dim newProfilePath As String = Path.Combine(previousProfileDirectory, profileFileName)
            ' Keeping the same derived file name maps to the loaded path itself, so the profile's
            ' own file is not reported as a conflict; case-only differences count as the same
            ' path.
            If Not String.Equals(newProfilePath, _loadedProfilePath, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(newProfilePath) Then
                Return "Ein Profil mit diesem Namen existiert bereits."
            End If

            Dim newName As String = txtUserName.Text.Trim()
            Dim newDescription As String = txtProfileDescription.Text.Trim()

            If String.Equals(newName, _loadedProfileName, StringComparison.Ordinal) AndAlso
               String.Equals(newDescription, _loadedProfileDescription, StringComparison.Ordinal) Then
                Return "Keine Änderungen vorhanden."
            End If

            Return String.Empty
        End If

        If pwdPassword Is Nothing OrElse String.IsNullOrWhiteSpace(pwdPassword.Password) Then
            Return "Bitte ein Profilpasswort eingeben."
        End If

        If pwdPasswordRepeat Is Nothing OrElse String.IsNullOrWhiteSpace(pwdPasswordRepeat.Password) Then
            Return "Bitte das Profilpasswort wiederholen."
        End If

        ' Compared exactly, while the checks above reject passwords that are empty or consist only
        ' of whitespace.
        If pwdPassword.Password <> pwdPasswordRepeat.Password Then
            Return "Die Profilpasswörter stimmen nicht überein."
        End If

        ' Hits the file system on every call, and UpdateEditorState calls this on each input
        ' change.
        If File.Exists(Path.Combine(GetProfilesDirectory(), profileFileName)) Then
            Return "Dieses Profil existiert bereits."
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps local UI state pointing at the renamed file. The last profile is always updated;
    ''' auto-login moves only if the file name changed, the entry targets the old file name and has
    ''' a KeyId, and its key type is "Usb" or "Device".
    ''' </summary>
    Private Sub UpdateLocalUiStateAfterProfileRename(oldProfilePath As String, newProfilePath As String)
        Try
            LocalUiStateService.SetLastSuccessfulProfile(newProfilePath)
        Catch
        End Try

        If String.Equals(Path.GetFileName(oldProfilePath), Path.GetFileName(newProfilePath), StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        Try
            Dim autoLogin As LocalUiStateService.AutoLoginConfiguration = LocalUiStateService.GetAutoLoginConfiguration()
            If autoLogin Is Nothing Then Exit Sub

            If Not String.Equals(autoLogin.ProfileFileName, Path.GetFileName(oldProfilePath), StringComparison.OrdinalIgnoreCase) Then Exit Sub
            If String.IsNullOrWhiteSpace(autoLogin.KeyId) Then Exit Sub

            If String.Equals(autoLogin.KeyType, "Usb", StringComparison.OrdinalIgnoreCase) Then
                LocalUiStateService.SetUsbAutoLogin(newProfilePath, autoLogin.KeyId)
            ElseIf String.Equals(autoLogin.KeyType, "Device", StringComparison.OrdinalIgnoreCase) Then
                LocalUiStateService.SetDeviceAutoLogin(newProfilePath, autoLogin.KeyId)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the login display only when this view sits inside a MainWindow; errors are
    ''' swallowed.
    ''' </summary>
    Private Sub NotifyMainWindowProfileChanged()
        Try
            Dim ownerWindow As MainWindow = TryCast(Window.GetWindow(Me), MainWindow)
            If ownerWindow IsNot Nothing Then
                ownerWindow.RefreshLoginDisplay()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the buffer in place; Nothing is accepted because the callers' Finally blocks may run
    ''' before a secret was obtained.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing Then Exit Sub
        CryptographicOperations.ZeroMemory(buffer)
    End Sub
#End Region

#Region "Status / Log"
    Private Sub AddLog(message As String)
        ' Each entry is prefixed with the local time as HH:mm:ss and inserted at index 0, so the
        ' newest entry is on top.
        Dim entry As String = DateTime.Now.ToString("HH:mm:ss") & "  " & message
        lstLog.Items.Insert(0, entry)

        While lstLog.Items.Count > MaxLogEntries
            lstLog.Items.RemoveAt(lstLog.Items.Count - 1)
        End While

        txtLogHint.Text = "Letzter Eintrag: " & message
    End Sub

    Private Sub SetInlineStatus(message As String)
        txtInlineStatus.Text = message
    End Sub

    Private Sub SetFooterStatus(message As String)
        txtStatus.Text = message
    End Sub

    Private Sub ShowCreateHint(message As String)
        txtCreateHint.Text = message
        txtCreateHint.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearCreateHint()
        txtCreateHint.Text = String.Empty
        txtCreateHint.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowDeleteHint(message As String)
        txtDeleteHint.Text = message
        txtDeleteHint.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearDeleteHint()
        txtDeleteHint.Text = String.Empty
        txtDeleteHint.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns the confirmation panel to its hidden, disabled state; each control is checked for
    ''' Nothing before use.
    ''' </summary>
    Private Sub ResetDeleteConfirm()
        If bdDeleteConfirmPanel IsNot Nothing Then
            bdDeleteConfirmPanel.Visibility = Visibility.Collapsed
        End If

        If txtDeleteConfirm IsNot Nothing Then
            txtDeleteConfirm.Clear()
        End If

        If txtDeleteExpectedName IsNot Nothing Then
            txtDeleteExpectedName.Text = "Kein Profil ausgewählt."
        End If

        If btnDeleteProfile IsNot Nothing Then
            btnDeleteProfile.IsEnabled = False
        End If
    End Sub
#End Region

#Region "Paths"
    ''' <summary>
    ''' Single access point for the profiles directory, used by creation, import, loading and
    ''' validation.
    ''' </summary>
    Private Function GetProfilesDirectory() As String
        Return HeimdallPaths.ProfilesDirectory
    End Function
#End Region

End Class
