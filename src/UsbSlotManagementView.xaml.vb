' Code-behind for a WPF view that lists the USB key slots stored in the logged-in profile's
' envelope, edits their validity, inactivity-lock, auto-login and PIN settings, and creates new
' key files on removable drives. The view runs in either a manage mode or a create mode, chosen by
' _isCreateMode; ApplyModeUi swaps the panels, and most handlers check the flag before acting.
' LoadSlots reloads the envelope from SessionManager.CurrentProfilePath and rebuilds the list, and
' save, delete, PIN actions and key creation all end by calling it, so the editor shows what was
' written. _isLoading is raised around programmatic control changes so change handlers skip their
' refresh work, while UpdateDetails and UpdateStartZoneState recompute the summary and the
' readiness of Save or Create after each user edit. Auto-login changes go straight to
' LocalUiStateService without Save, and PIN actions are refused while unsaved slot settings are
' pending.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports WPFLernenUI.Heimdall.Core

Public Class UsbSlotManagementView
    ''' <summary>
    ''' The key file path is built as drive root, then UsbKeyFolderName, then UsbKeyFileName;
    ''' UsbKeyFolderName doubles as the footer's product text in UpdateFooterVersion.
    ''' </summary>
    Const UsbKeyFileName As String = "heimdall_usbkey.huk"
    Const UsbKeyFolderName As String = "Heimdall"
    ''' <summary>
    ''' Inclusive bounds for the inactivity-lock day count, shared by the clamping helpers,
    ''' TryGetKeepaliveDays and the validation message, so changing them updates every check at
    ''' once.
    ''' </summary>
    Const KeepaliveMinDays As Integer = 1
    Const KeepaliveMaxDays As Integer = 365
    Const KeepaliveDefaultDays As Integer = 30
    ''' <summary>
    ''' Compared against the number of non-null entries in _envelope.UsbKeySlots, not against
    ''' _items, both for the New button and for the create-mode readiness check.
    ''' </summary>
    Const MaxUsbKeySlots As Integer = 3

    ''' <summary>
    ''' Bound to lstSlots in the Loaded handler and rebuilt from scratch on every LoadSlots; each
    ''' item wraps the slot object taken from _envelope.
    ''' </summary>
    Private ReadOnly _items As New ObservableCollection(Of UsbSlotListItem)()
    ''' <summary>
    ''' Kept index-aligned with the string items in lstUsbDrives, because
    ''' lstUsbDrives_SelectionChanged maps SelectedIndex straight into this list; both are cleared
    ''' and refilled together.
    ''' </summary>
    Private ReadOnly _availableDrives As New List(Of DriveInfo)()
    ''' <summary>
    ''' Holds the envelope read by the last LoadSlots; it is Nothing when no session exists or
    ''' loading failed, and save and delete change this object in place before writing it back.
    ''' </summary>
    Private _envelope As WPFLernenUI.Heimdall.Models.ProfileFileEnvelope
    ''' <summary>
    ''' Points at an object inside _envelope.UsbKeySlots, so btnSave_Click edits the envelope
    ''' through it directly; in create mode it is kept at Nothing.
    ''' </summary>
    Private _selectedSlot As WPFLernenUI.Heimdall.Models.MasterKeySlot
    Private _selectedDrive As DriveInfo
    ''' <summary>
    ''' Starts as True so change events raised while InitializeComponent and the constructor set up
    ''' controls do not run the refresh handlers before the view is ready.
    ''' </summary>
    Private _isLoading As Boolean = True
    Private _isCreateMode As Boolean
    ''' <summary>
    ''' KeyId selected before create mode was entered, so cancelling can reselect the same slot.
    ''' </summary>
    Private _previousSelectedKeyId As String
    ''' <summary>
    ''' Remembered so keyboard focus can return to the help button after the help slider closes.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Shared by all help buttons: records the clicked button for focus restoration, then opens the
    ''' slider with a help file path relative to the help content root.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        UsbSlotHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub SlotsHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/UsbSchluesselUndDreiSlots.json")
    End Sub

    Private Sub UsbFileHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/UsbStickUndSchluesseldatei.json")
    End Sub

    Private Sub ValidityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/Gueltigkeit.json")
    End Sub

    Private Sub TimeSourceHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/Zeitquelle.json")
    End Sub

    Private Sub InactivityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/Inaktivitaetssperre.json")
    End Sub

    Private Sub AutoLoginHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/AutomatischeAnmeldung.json")
    End Sub

    Private Sub PinHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "UsbLogin/PinSchutz.json")
    End Sub

    ''' <summary>
    ''' Returns focus to the button that opened help; if the sender was not a Button, TryCast left
    ''' the field Nothing and nothing is focused.
    ''' </summary>
    Private Sub UsbSlotHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Combo index 0 is the "no PIN mode" entry, set while _isLoading is still True; only then is
    ''' the flag cleared and the tooltips and footer filled in.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        cmbPinProtection.SelectedIndex = 0
        _isLoading = False
        ConfigureToolTips()
        UpdateFooterVersion()
    End Sub

    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(btnRefresh, "USB-Schlüssel neu laden", "Liest die mit dem aktiven Profil verknüpften USB-Schlüssel erneut ein.")
        SetHeimdallToolTip(btnNewUsbKey, "Neuen USB-Schlüssel erstellen", "Wechselt zur Erstellung eines neuen USB-Schlüssels und legt dabei auch die Verknüpfung im aktiven Profil an.")
        SetHeimdallToolTip(lstSlots, "USB-Schlüssel auswählen", "Wähle einen USB-Schlüssel aus, um seine Einstellungen zu ändern oder die Verknüpfung aus dem Profil zu entfernen.")
        SetHeimdallToolTip(btnRefreshUsb, "USB-Sticks neu suchen", "Sucht erneut nach angeschlossenen und einsatzbereiten USB-Sticks.")
        SetHeimdallToolTip(lstUsbDrives, "USB-Stick auswählen", "Wähle den USB-Stick aus, auf dem Heimdall die Schlüsseldatei anlegen soll.")
        SetHeimdallToolTip(btnRemoveUsbKeyFile, "Schlüsseldatei vom Stick entfernen", "Entfernt nur die Heimdall-Schlüsseldatei vom ausgewählten USB-Stick. Eine vorhandene Zuordnung im Profil bleibt erhalten.")
        SetHeimdallToolTip(txtLabel, "Beschreibung", "Vergib einen gut erkennbaren Namen für diesen USB-Schlüssel.")
        SetHeimdallToolTip(rbUnlimited, "Unbegrenzt gültig", "Der USB-Schlüssel besitzt kein festes Ablaufdatum.")
        SetHeimdallToolTip(rbDateRange, "Gültigkeitszeitraum festlegen", "Der USB-Schlüssel kann nur innerhalb des festgelegten Zeitraums verwendet werden.")
        SetHeimdallToolTip(dpValidFrom, "Gültig ab", "Optionaler erster Tag, an dem der USB-Schlüssel verwendet werden darf.")
        SetHeimdallToolTip(dpValidUntil, "Gültig bis", "Letzter Tag, an dem der zeitlich begrenzte USB-Schlüssel verwendet werden darf.")
        SetHeimdallToolTip(rbSystemTime, "Computerzeit", "Prüft den Gültigkeitszeitraum anhand der Uhrzeit dieses Computers. Dafür ist keine Internetverbindung erforderlich.")
        SetHeimdallToolTip(rbInternetTime, "Internetzeit", "Verwendet für die Gültigkeitsprüfung eine Zeitreferenz aus dem Internet. Dafür wird bei der Prüfung eine Internetverbindung benötigt.")
        SetHeimdallToolTip(chkKeepalive, "Sperre bei längerer Nichtbenutzung", "Sperrt den USB-Schlüssel, wenn er länger als die festgelegte Anzahl Tage nicht erfolgreich verwendet wurde.")
        SetHeimdallToolTip(txtKeepaliveDays, "Tage bis zur Sperre", "Legt fest, nach wie vielen Tagen ohne erfolgreiche Nutzung der USB-Schlüssel gesperrt wird. Zulässig sind 1 bis 365 Tage.")
        SetHeimdallToolTip(chkAutoLogin, "Automatische Anmeldung", "Verwendet diesen USB-Schlüssel auf diesem Computer für die automatische Anmeldung. Es kann immer nur ein USB-Schlüssel dafür ausgewählt sein.")
        SetHeimdallToolTip(btnDelete, "Aus Profil entfernen", "Entfernt die Verknüpfung dieses USB-Schlüssels aus dem Profil. Die Schlüsseldatei auf dem USB-Stick bleibt bestehen.")
        SetHeimdallToolTip(btnSave, "Änderungen speichern", "Speichert die geänderten Einstellungen dieses USB-Schlüssels im Profil.")
        SetHeimdallToolTip(btnCancelCreate, "Erstellung abbrechen", "Kehrt zur Liste der bereits verknüpften USB-Schlüssel zurück.")
        SetHeimdallToolTip(btnCreateUsbKey, "USB-Schlüssel erstellen", "Erstellt die Schlüsseldatei auf dem ausgewählten USB-Stick und verknüpft sie mit dem aktiven Profil.")
    End Sub

    ''' <summary>
    ''' Builds a two-line tooltip (title, wrapped body capped at 380 pixels) styled from the
    ''' TooltipTitle and TooltipText resources; when a resource is missing TryCast yields Nothing
    ''' and the default style applies. Calling it again replaces the earlier tooltip, which
    ''' UpdateNewKeyButtonState relies on.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then
            Return
        End If

        Dim content As New StackPanel()
        Dim titleBlock As New TextBlock() With {.Text = title}
        Dim textBlock As New TextBlock() With {.Text = text, .Margin = New Thickness(0, 6, 0, 0), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 380}
        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)
        content.Children.Add(titleBlock)
        content.Children.Add(textBlock)

        element.ToolTip = New ToolTip() With {.Content = content}
        ' Lets the tooltip show while the element is disabled, so a greyed-out button such as New
        ' can still explain why it is unavailable.
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    ''' <summary>
    ''' Uses the entry assembly's version, falling back to the executing assembly when
    ''' GetEntryAssembly returns Nothing; without a version only the folder-name text is shown.
    ''' </summary>
    Private Sub UpdateFooterVersion()
        Dim assembly = Reflection.Assembly.GetEntryAssembly()
        If assembly Is Nothing Then
            assembly = Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim version = assembly.GetName().Version
        txtFooterVersion.Text = If(version Is Nothing, UsbKeyFolderName, UsbKeyFolderName & " V" & FormatDisplayVersion(version))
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
    ''' Loaded can fire each time the view re-enters the visual tree, so the slot list is rebuilt
    ''' from the profile every time, not only once.
    ''' </summary>
    Private Sub UsbSlotManagementView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        lstSlots.ItemsSource = _items
        ApplyModeUi()
        LoadSlots()
    End Sub

    ''' <summary>
    ''' Create mode hides the slot list, the manage actions and the auto-login and PIN sections,
    ''' because those work on an existing slot; the titles switch with the same flag.
    ''' </summary>
    Private Sub ApplyModeUi()
        gridManageLeft.Visibility = If(_isCreateMode, Visibility.Collapsed, Visibility.Visible)
        gridCreateLeft.Visibility = If(_isCreateMode, Visibility.Visible, Visibility.Collapsed)
        gridManageActions.Visibility = If(_isCreateMode, Visibility.Collapsed, Visibility.Visible)
        gridCreateActions.Visibility = If(_isCreateMode, Visibility.Visible, Visibility.Collapsed)
        bdAutoLoginSection.Visibility = If(_isCreateMode, Visibility.Collapsed, Visibility.Visible)
        bdPinProtectionSection.Visibility = If(_isCreateMode, Visibility.Collapsed, Visibility.Visible)

        If _isCreateMode Then
            txtEditorTitle.Text = "Neuen USB-Schlüssel erstellen"
            txtEditorSubtitle.Text = "Lege die Eigenschaften des neuen USB-Schlüssels fest. Heimdall erstellt die Schlüsseldatei und verknüpft sie direkt mit dem aktiven Profil."
            txtStartZoneTitle.Text = "USB-Schlüssel erstellen"
        Else
            txtEditorTitle.Text = "USB-Schlüssel bearbeiten"
            txtEditorSubtitle.Text = "Die Einstellungen werden im Profil gespeichert. Die Schlüsseldatei auf dem USB-Stick wird dabei nicht verändert."
            txtStartZoneTitle.Text = "USB-Schlüssel verwalten"
        End If
    End Sub

    ''' <summary>
    ''' Rechecks session and slot limit itself because the button can be pressed before the latest
    ''' state has been applied to it; the count comes from the envelope loaded by the last
    ''' LoadSlots.
    ''' </summary>
    Private Sub btnNewUsbKey_Click(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Dialogs.HeimdallDialogService.ShowWarning("Anmeldung erforderlich", "Ein USB-Schlüssel kann nur für ein geladenes und entsperrtes Profil erstellt werden.", Nothing)
            Return
        End If
        If GetUsbSlotCount() >= MaxUsbKeySlots Then
            Dialogs.HeimdallDialogService.ShowWarning("Maximale Anzahl erreicht", "Dieses Profil enthält bereits drei USB-Schlüssel. Entferne zuerst einen USB-Schlüssel aus dem Profil, bevor du einen neuen erstellst.", Nothing)
            Return
        End If

        ' Saved before _selectedSlot is cleared so btnCancelCreate_Click can hand the same key
        ' back to LoadSlots.
        _previousSelectedKeyId = If(_selectedSlot Is Nothing, Nothing, _selectedSlot.KeyId)
        _isCreateMode = True
        ' Clearing the selection makes IsEditorActive depend on the session only, keeps btnDelete
        ' disabled and stops PIN helpers from acting on the old slot while creating.
        _selectedSlot = Nothing
        ApplyModeUi()
        ' Order matters: ClearEditorForCreate resets the fields first, and SetEditorEnabled then
        ' reads the reset radio and checkbox states to decide which sub-inputs are enabled.
        ClearEditorForCreate()
        SetEditorEnabled(True)
        LoadUsbDrives()
        SetStatus("Neuen USB-Schlüssel konfigurieren.")
        UpdateDetails()
        UpdateStartZoneState()
    End Sub

    Private Sub btnCancelCreate_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing has been written in create mode, so cancelling only leaves the mode and reloads
        ' the list with the previously selected key.
        ExitCreateMode(_previousSelectedKeyId)
        SetStatus("Erstellung abgebrochen. Keine Änderungen wurden vorgenommen.")
    End Sub

    ''' <summary>
    ''' _isCreateMode must be False before LoadSlots runs, otherwise lstSlots_SelectionChanged
    ''' ignores the reselection and the editor stays empty.
    ''' </summary>
    Private Sub ExitCreateMode(selectKeyId As String)
        _isCreateMode = False
        _selectedDrive = Nothing
        _availableDrives.Clear()
        lstUsbDrives.Items.Clear()
        ApplyModeUi()
        LoadSlots(selectKeyId)
    End Sub

    ''' <summary>
    ''' Ignored in create mode, where reloading would rebuild the slot list under the create form;
    ''' otherwise the current key is reselected after the reload.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        If _isCreateMode Then
            Return
        End If
        Dim currentKeyId = If(_selectedSlot Is Nothing, Nothing, _selectedSlot.KeyId)
        LoadSlots(currentKeyId)
        SetStatus("USB-Schlüssel neu geladen.")
    End Sub

    ''' <summary>
    ''' Resets all slot state, reloads the envelope and fills _items ordered by SlotIndex, then
    ''' selects selectKeyId (compared case-insensitively) or falls back to the first item. Any
    ''' existing loading flag is restored instead of simply cleared, so a caller that already set it
    ''' keeps it.
    ''' </summary>
    Private Sub LoadSlots(Optional selectKeyId As String = Nothing)
        Dim previousLoadingState = _isLoading
        _isLoading = True

        Try
            ' Clearing the selection here raises SelectionChanged, which is skipped because
            ' _isLoading is True; the editor is cleared explicitly instead.
            _items.Clear()
            _selectedSlot = Nothing
            _envelope = Nothing
            lstSlots.SelectedItem = Nothing
            ClearEditor()
            SetEditorEnabled(False)

            ' The early Return statements still run the Finally block but also leave the method,
            ' so the button state update and selection code below do not run on these paths.
            If Not SessionManager.IsLoggedIn Then
                txtSlotStatus.Text = "Keine aktive Profilsitzung. Bitte zuerst anmelden."
                SetStatus("USB-Anmeldung erfordert ein angemeldetes Profil.")
                Return
            End If

            If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
                txtSlotStatus.Text = "Das aktive Profil ist nicht vollständig verfügbar."
                SetStatus("Das aktive Profil ist nicht vollständig verfügbar.")
                Return
            End If

            ' Any exception from loading lands in the Catch below, which leaves _envelope at
            ' Nothing so save, delete and the manage readiness check refuse to act.
            _envelope = Services.ProfileFileService.LoadEnvelope(SessionManager.CurrentProfilePath)

            If _envelope.UsbKeySlots IsNot Nothing Then
                ' Null entries are skipped and the rest are shown in SlotIndex order; the same
                ' ordering is used when btnDelete_Click renumbers the slots.
                For Each slot In _envelope.UsbKeySlots.Where(Function(s As WPFLernenUI.Heimdall.Models.MasterKeySlot) s IsNot Nothing).OrderBy(Function(s As WPFLernenUI.Heimdall.Models.MasterKeySlot) s.SlotIndex)
                    _items.Add(New UsbSlotListItem(slot))
                Next
            End If

            Select Case _items.Count
                Case 0
                    txtSlotStatus.Text = "Dieses Profil enthält keine verknüpften USB-Schlüssel."
                Case 1
                    txtSlotStatus.Text = "1 USB-Schlüssel ist mit diesem Profil verknüpft."
                Case Else
                    txtSlotStatus.Text = _items.Count.ToString() & " USB-Schlüssel sind mit diesem Profil verknüpft."
            End Select
            ' Appended after the count message, so with three slots the text reads the count
            ' first, then the limit notice.
            If _items.Count >= MaxUsbKeySlots Then
                txtSlotStatus.Text &= " Die maximale Anzahl von drei USB-Schlüsseln ist erreicht."
            End If
        Catch ex As Exception
            txtSlotStatus.Text = "USB-Schlüssel konnten nicht geladen werden."
            SetStatus("USB-Schlüssel konnten nicht geladen werden: " & ex.Message)
        Finally
            ' Restores the caller's flag before selection happens below; the selection must run
            ' with _isLoading False so lstSlots_SelectionChanged fills the editor.
            _isLoading = previousLoadingState
        End Try

        UpdateNewKeyButtonState()

        ' Setting SelectedItem triggers lstSlots_SelectionChanged, which fills the editor, enables
        ' it and refreshes details; with an empty list the editor is reset here instead.
        If _items.Count > 0 Then
            Dim toSelect As UsbSlotListItem = Nothing

            If Not String.IsNullOrWhiteSpace(selectKeyId) Then
                toSelect = _items.FirstOrDefault(Function(item) item.Slot IsNot Nothing AndAlso String.Equals(item.Slot.KeyId, selectKeyId, StringComparison.OrdinalIgnoreCase))
            End If

            ' If the requested key is gone, for example after a delete, the first slot in
            ' SlotIndex order is selected.
            If toSelect Is Nothing Then
                toSelect = _items(0)
            End If

            lstSlots.SelectedItem = toSelect
            lstSlots.ScrollIntoView(toSelect)
        Else
            ClearEditor()
            SetEditorEnabled(False)
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Called after each reload so both enabled state and tooltip follow the slot count; the
    ''' tooltip is swapped to explain the limit when three slots exist.
    ''' </summary>
    Private Sub UpdateNewKeyButtonState()
        If btnNewUsbKey Is Nothing Then
            Return
        End If

        ' Requires a session, a profile path and fewer than MaxUsbKeySlots non-null slots; with no
        ' loaded envelope the count is 0, so only the session checks decide.
        Dim canCreateKey As Boolean = SessionManager.IsLoggedIn AndAlso
            Not String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) AndAlso
            GetUsbSlotCount() < MaxUsbKeySlots
        btnNewUsbKey.IsEnabled = canCreateKey

        If GetUsbSlotCount() >= MaxUsbKeySlots Then
            SetHeimdallToolTip(btnNewUsbKey, "Maximale Anzahl erreicht", "Ein Profil kann bis zu drei USB-Schlüssel enthalten. Entferne zuerst einen vorhandenen Schlüssel aus dem Profil.")
        Else
            SetHeimdallToolTip(btnNewUsbKey, "Neuen USB-Schlüssel erstellen", "Wechselt zur Erstellung eines neuen USB-Schlüssels und legt dabei auch die Verknüpfung im aktiven Profil an.")
        End If
    End Sub

    ''' <summary>
    ''' Counts only non-null entries, matching the filter LoadSlots applies; a missing envelope or
    ''' slot list counts as 0.
    ''' </summary>
    Private Function GetUsbSlotCount() As Integer
        If _envelope Is Nothing OrElse _envelope.UsbKeySlots Is Nothing Then
            Return 0
        End If

        Dim count As Integer = 0
        For Each slot In _envelope.UsbKeySlots
            If slot IsNot Nothing Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Skipped while LoadSlots or FillEditor is changing controls and during create mode, where the
    ''' list is hidden and must not overwrite the create form.
    ''' </summary>
    Private Sub lstSlots_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoading OrElse _isCreateMode Then
            Return
        End If

        Dim item = TryCast(lstSlots.SelectedItem, UsbSlotListItem)

        ' A cleared selection disables the editor and resets the readiness zone to its "select a
        ' key" message.
        If item Is Nothing Then
            _selectedSlot = Nothing
            ClearEditor()
            SetEditorEnabled(False)
            UpdateDetails()
            UpdateStartZoneState()
            Return
        End If

        ' FillEditor runs before SetEditorEnabled because the enabled state of date, time-source
        ' and day inputs depends on the radio and checkbox values it writes.
        _selectedSlot = item.Slot
        FillEditor(_selectedSlot)
        SetEditorEnabled(True)
        UpdateDetails()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Only meaningful in create mode; remembers the selected drive by root path so the same stick
    ''' is reselected if it is still present.
    ''' </summary>
    Private Sub btnRefreshUsb_Click(sender As Object, e As RoutedEventArgs)
        If Not _isCreateMode Then
            Return
        End If
        Dim currentRoot = If(_selectedDrive Is Nothing, Nothing, _selectedDrive.RootDirectory.FullName)
        LoadUsbDrives(currentRoot)
        SetStatus("USB-Sticks neu gesucht.")
    End Sub

    ''' <summary>
    ''' Rebuilds the drive list with ready removable drives sorted by name, keeping _availableDrives
    ''' and the list items index-aligned; a drive whose root matches selectRoot is reselected, which
    ''' raises lstUsbDrives_SelectionChanged and sets _selectedDrive again.
    ''' </summary>
    Private Sub LoadUsbDrives(Optional selectRoot As String = Nothing)
        _availableDrives.Clear()
        lstUsbDrives.Items.Clear()
        _selectedDrive = Nothing

        Try
            ' Drives that are not ready are excluded up front, because their VolumeLabel and
            ' RootDirectory are read below and in UpdateCreateDriveDetails.
            _availableDrives.AddRange(IO.DriveInfo.GetDrives() _
                .Where(Function(d As IO.DriveInfo) d.IsReady AndAlso d.DriveType = IO.DriveType.Removable) _
                .OrderBy(Function(d As IO.DriveInfo) d.Name))

            For Each drive In _availableDrives
                Dim label = If(String.IsNullOrWhiteSpace(drive.VolumeLabel), "Ohne Namen", drive.VolumeLabel)
                ' Each entry is shown as "Name (Label)", with a fixed placeholder when the label
                ' is blank.
                lstUsbDrives.Items.Add(String.Format("{0} ({1})", drive.Name, label))
            Next

            If _availableDrives.Count = 0 Then
                txtUsbStatus.Text = "Keine einsatzbereiten USB-Sticks gefunden."
            Else
                txtUsbStatus.Text = "Wähle einen USB-Stick aus."
            End If

            ' Lists are cleared first, so setting SelectedIndex always raises a selection change,
            ' even when the stick lands at the same index as before.
            If Not String.IsNullOrWhiteSpace(selectRoot) Then
                For i = 0 To _availableDrives.Count - 1
                    If String.Equals(_availableDrives(i).RootDirectory.FullName, selectRoot, StringComparison.OrdinalIgnoreCase) Then
                        lstUsbDrives.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            txtUsbStatus.Text = "USB-Sticks konnten nicht eingelesen werden."
            SetStatus("USB-Sticks konnten nicht eingelesen werden: " & ex.Message)
        End Try

        UpdateCreateDriveDetails()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Maps the list index back into _availableDrives; an index outside that list, such as -1 after
    ''' a clear, counts as no selection.
    ''' </summary>
    Private Sub lstUsbDrives_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _isCreateMode Then
            Return
        End If

        If lstUsbDrives.SelectedIndex < 0 OrElse lstUsbDrives.SelectedIndex >= _availableDrives.Count Then
            _selectedDrive = Nothing
            txtUsbStatus.Text = "Kein USB-Stick ausgewählt."
        Else
            _selectedDrive = _availableDrives(lstUsbDrives.SelectedIndex)
            txtUsbStatus.Text = "Ausgewählt: " & _selectedDrive.Name
        End If

        UpdateCreateDriveDetails()
        UpdateDetails()
        UpdateStartZoneState()
    End Sub

    ''' <summary>
    ''' Shows drive name, label and whether the key file exists, and enables key-file removal only
    ''' when the file is present; it checks the disk on every call, so it follows external changes.
    ''' </summary>
    Private Sub UpdateCreateDriveDetails()
        If txtCreateDetails Is Nothing Then
            Return
        End If

        If _selectedDrive Is Nothing Then
            txtCreateDetails.Text = "Wähle einen USB-Stick aus."
            btnRemoveUsbKeyFile.IsEnabled = False
            Return
        End If

        Dim keyFileExists = File.Exists(GetUsbKeyFilePath(_selectedDrive))
        Dim label = If(String.IsNullOrWhiteSpace(_selectedDrive.VolumeLabel), "Ohne Namen", _selectedDrive.VolumeLabel)
        txtCreateDetails.Text = "Laufwerk: " & _selectedDrive.Name & Environment.NewLine &
            "Bezeichnung: " & label & Environment.NewLine &
            "Heimdall-Schlüsseldatei: " & If(keyFileExists, "vorhanden", "nicht vorhanden")
        btnRemoveUsbKeyFile.IsEnabled = keyFileExists
    End Sub

    ''' <summary>
    ''' Copies a stored slot into the controls under _isLoading so each control change does not run
    ''' the handlers; UpdateVisibility runs after the flag is restored to apply date and day-input
    ''' enabled states.
    ''' </summary>
    Private Sub FillEditor(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot)
        Dim previousLoadingState = _isLoading
        _isLoading = True
        Try
            ' Label falls back to DisplayName when blank, the same order used by
            ' UsbSlotListItem.Title and HasPendingUsbSettingsChanges.
            txtLabel.Text = If(String.IsNullOrWhiteSpace(slot.Label), slot.DisplayName, slot.Label)
            rbUnlimited.IsChecked = slot.UnlimitedValidity
            rbDateRange.IsChecked = Not slot.UnlimitedValidity
            ' Stored UTC bounds are shown as local calendar dates; ToUtcDate and ToUtcEndOfDay
            ' turn them back into UTC when saving.
            dpValidFrom.SelectedDate = ToLocalDate(slot.ValidFromUtc)
            dpValidUntil.SelectedDate = ToLocalDate(slot.ValidUntilUtc)
            SelectTimeValidationMode(slot.TimeValidationMode)
            chkKeepalive.IsChecked = slot.InactivityLockEnabled
            ' A stored 0, which btnSave_Click writes when the lock is off, is shown as the 30-day
            ' default by SetKeepaliveDays.
            SetKeepaliveDays(slot.MaxInactiveDays)
            UpdateAutoLoginEditor(slot)
            UpdatePinEditor(slot)
        Finally
            _isLoading = previousLoadingState
        End Try
        UpdateVisibility()
    End Sub

    ''' <summary>
    ''' Resets every input to the defaults shown when nothing is selected: unlimited validity,
    ''' computer time, lock off with 30 days, auto-login unchecked and disabled, and a cleared PIN
    ''' section.
    ''' </summary>
    Private Sub ClearEditor()
        Dim previousLoadingState = _isLoading
        _isLoading = True
        Try
            txtLabel.Text = String.Empty
            rbUnlimited.IsChecked = True
            rbDateRange.IsChecked = False
            dpValidFrom.SelectedDate = Nothing
            dpValidUntil.SelectedDate = Nothing
            rbSystemTime.IsChecked = True
            rbInternetTime.IsChecked = False
            chkKeepalive.IsChecked = False
            SetKeepaliveDays(KeepaliveDefaultDays)
            chkAutoLogin.IsChecked = False
            ' Disabled here because no slot is selected; UpdateAutoLoginEditorState re-enables it
            ' once a slot has been filled in.
            chkAutoLogin.IsEnabled = False
            txtAutoLoginInfo.Text = "Auf diesem Computer kann nur ein USB-Schlüssel für die automatische Anmeldung ausgewählt sein."
            UpdatePinEditor(Nothing)
        Finally
            _isLoading = previousLoadingState
        End Try
        UpdateVisibility()
    End Sub

    ''' <summary>
    ''' Builds on ClearEditor and puts the default description in the label so the create form
    ''' starts valid; the radio, checkbox and day resets repeat ClearEditor's values.
    ''' </summary>
    Private Sub ClearEditorForCreate()
        ClearEditor()
        txtLabel.Text = "USB-Schlüssel"
        rbUnlimited.IsChecked = True
        rbSystemTime.IsChecked = True
        chkKeepalive.IsChecked = False
        SetKeepaliveDays(KeepaliveDefaultDays)
        UpdateVisibility()
    End Sub

    ''' <summary>
    ''' Enables the main inputs and derives sub-input states from the current radio and checkbox
    ''' values. In manage mode btnSave is afterwards overridden by UpdateManageStartZoneState, which
    ''' callers run next through UpdateDetails or UpdateStartZoneState.
    ''' </summary>
    Private Sub SetEditorEnabled(enabled As Boolean)
        txtLabel.IsEnabled = enabled
        rbUnlimited.IsEnabled = enabled
        rbDateRange.IsEnabled = enabled
        chkKeepalive.IsEnabled = enabled

        ' Date pickers and time-source radios only take input when a date range is selected; the
        ' time-source block is dimmed to 55 percent opacity otherwise.
        Dim validityInputsEnabled As Boolean = CBool(enabled AndAlso rbDateRange.IsChecked)
        dpValidFrom.IsEnabled = validityInputsEnabled
        dpValidUntil.IsEnabled = validityInputsEnabled
        rbSystemTime.IsEnabled = validityInputsEnabled
        rbInternetTime.IsEnabled = validityInputsEnabled
        gridTimeSourceOptions.Opacity = If(validityInputsEnabled, 1.0, 0.55)

        Dim keepaliveNumberEnabled As Boolean = CBool(enabled AndAlso chkKeepalive.IsChecked)
        txtKeepaliveDays.IsEnabled = keepaliveNumberEnabled
        btnKeepaliveMinus.IsEnabled = keepaliveNumberEnabled
        btnKeepalivePlus.IsEnabled = keepaliveNumberEnabled
        ' Auto-login is never offered in create mode because no key id exists yet to register.
        If _isCreateMode Then
            chkAutoLogin.IsEnabled = False
        Else
            UpdateAutoLoginEditorState(enabled)
        End If
        btnSave.IsEnabled = enabled AndAlso Not _isCreateMode
        btnDelete.IsEnabled = enabled AndAlso Not _isCreateMode AndAlso _selectedSlot IsNot Nothing
    End Sub

    ''' <summary>
    ''' Decides whether dependent inputs may be enabled: in create mode a session is enough, in
    ''' manage mode a slot must be selected.
    ''' </summary>
    Private Function IsEditorActive() As Boolean
        If _isCreateMode Then
            Return SessionManager.IsLoggedIn
        End If

        Return _selectedSlot IsNot Nothing
    End Function

    ''' <summary>
    ''' This and the following change handlers only refresh summary and readiness for user edits;
    ''' programmatic changes made under _isLoading are ignored.
    ''' </summary>
    Private Sub InputChanged(sender As Object, e As TextChangedEventArgs)
        If Not _isLoading Then
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Switching between unlimited and date range also changes which inputs are shown, so
    ''' UpdateVisibility runs before the summaries.
    ''' </summary>
    Private Sub ValidityChanged(sender As Object, e As RoutedEventArgs)
        If Not _isLoading Then
            UpdateVisibility()
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    Private Sub DateChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _isLoading Then
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    Private Sub TimeValidationChanged(sender As Object, e As RoutedEventArgs)
        If Not _isLoading Then
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Toggling the inactivity lock enables or disables the day input, so visibility is recomputed
    ''' before the summaries.
    ''' </summary>
    Private Sub KeepaliveChanged(sender As Object, e As RoutedEventArgs)
        If Not _isLoading Then
            UpdateVisibility()
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Shows the date range block only for date-range validity and enables dates, time source and
    ''' day input only while IsEditorActive holds; it returns early until the named controls exist.
    ''' </summary>
    Private Sub UpdateVisibility()
        If gridDateRange Is Nothing Then
            Return
        End If

        Dim editorActive = IsEditorActive()
        Dim validityDetailsVisible As Boolean = CBool(rbDateRange.IsChecked)
        gridDateRange.Visibility = If(validityDetailsVisible, Visibility.Visible, Visibility.Collapsed)
        dpValidFrom.IsEnabled = editorActive AndAlso validityDetailsVisible
        dpValidUntil.IsEnabled = editorActive AndAlso validityDetailsVisible
        rbSystemTime.IsEnabled = editorActive AndAlso validityDetailsVisible
        rbInternetTime.IsEnabled = editorActive AndAlso validityDetailsVisible
        gridTimeSourceOptions.IsEnabled = editorActive AndAlso validityDetailsVisible
        gridTimeSourceOptions.Opacity = If(editorActive AndAlso validityDetailsVisible, 1.0, 0.55)

        Dim keepaliveNumberEnabled As Boolean = CBool(editorActive AndAlso chkKeepalive.IsChecked)
        txtKeepaliveDays.IsEnabled = keepaliveNumberEnabled
        btnKeepaliveMinus.IsEnabled = keepaliveNumberEnabled
        btnKeepalivePlus.IsEnabled = keepaliveNumberEnabled
    End Sub

    Private Sub KeepaliveDays_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not _isLoading Then
            UpdateDetails()
            UpdateStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Rejects any typed text that contains a non-digit, so the box can only hold digits, but may
    ''' still be empty or out of range, for example 0 or 999.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        If Not String.IsNullOrEmpty(e.Text) Then
            e.Handled = e.Text.Any(Function(ch As Char) Not Char.IsDigit(ch))
        End If
    End Sub

    ''' <summary>
    ''' Pasting is cancelled unless the clipboard holds text made only of digits; blank text is also
    ''' rejected.
    ''' </summary>
    Private Sub KeepaliveDays_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        If Not e.DataObject.GetDataPresent(DataFormats.Text) Then
            e.CancelCommand()
            Return
        End If

        Dim pastedText = TryCast(e.DataObject.GetData(DataFormats.Text), String)
        If String.IsNullOrWhiteSpace(pastedText) OrElse pastedText.Any(Function(ch As Char) Not Char.IsDigit(ch)) Then
            e.CancelCommand()
        End If
    End Sub

    ''' <summary>
    ''' Up and Down step the value by one and are marked handled so the caret does not move.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Up Then
            AdjustKeepaliveDays(1)
            e.Handled = True
        ElseIf e.Key = Key.Down Then
            AdjustKeepaliveDays(-1)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only reacts when the box is enabled, so scrolling over a disabled box passes the wheel event
    ''' on to the parent.
    ''' </summary>
    Private Sub KeepaliveDays_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If txtKeepaliveDays IsNot Nothing AndAlso txtKeepaliveDays.IsEnabled Then
            AdjustKeepaliveDays(If(e.Delta > 0, 1, -1))
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Clamps whatever is left when the user leaves the box, so typed values such as 999 become
    ''' 365.
    ''' </summary>
    Private Sub KeepaliveDays_LostFocus(sender As Object, e As RoutedEventArgs)
        NormalizeKeepaliveDays()
    End Sub

    Private Sub btnKeepaliveMinus_Click(sender As Object, e As RoutedEventArgs)
        AdjustKeepaliveDays(-1)
    End Sub

    Private Sub btnKeepalivePlus_Click(sender As Object, e As RoutedEventArgs)
        AdjustKeepaliveDays(1)
    End Sub

    ''' <summary>
    ''' Parses the text, using the 30-day default when parsing fails, adds delta and clamps to 1 to
    ''' 365. For example "365" plus 1 stays 365, and empty text plus 1 gives 31.
    ''' </summary>
    Private Sub AdjustKeepaliveDays(delta As Integer)
        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        Dim days As Integer
        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            days = KeepaliveDefaultDays
        End If

        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days + delta))
        txtKeepaliveDays.Text = days.ToString()
        ' Selecting the new text lets the user type over it directly after stepping.
        txtKeepaliveDays.SelectAll()
    End Sub

    ''' <summary>
    ''' Clamps without stepping; unlike SetKeepaliveDays, a parsed 0 becomes 1, not the default, and
    ''' only text that cannot be parsed becomes 30.
    ''' </summary>
    Private Sub NormalizeKeepaliveDays()
        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        Dim days As Integer
        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            days = KeepaliveDefaultDays
        End If

        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days))
        txtKeepaliveDays.Text = days.ToString()
    End Sub

    ''' <summary>
    ''' Returns True only for a parsed value inside the allowed range; days is set to 0 first so a
    ''' False result never leaves an earlier value behind.
    ''' </summary>
    Private Function TryGetKeepaliveDays(ByRef days As Integer) As Boolean
        days = 0
        If txtKeepaliveDays Is Nothing Then
            Return False
        End If

        If Not Integer.TryParse(txtKeepaliveDays.Text, days) Then
            Return False
        End If

        Return days >= KeepaliveMinDays AndAlso days <= KeepaliveMaxDays
    End Function

    ''' <summary>
    ''' Writes the summary lines and then the readiness zone; create mode only shows the label and
    ''' drive details, and no selection shows placeholder text.
    ''' </summary>
    Private Sub UpdateDetails()
        If txtSummary Is Nothing OrElse txtDetails Is Nothing Then
            Return
        End If

        ' In create mode txtDetails is left as it was; the drive details box carries the
        ' information instead.
        If _isCreateMode Then
            txtSummary.Text = "Neuer USB-Schlüssel: " & GetEditorLabel()
            UpdateCreateDriveDetails()
            UpdateStartZoneState()
            Return
        End If

        If _selectedSlot Is Nothing Then
            txtDetails.Text = "Bitte einen USB-Schlüssel auswählen."
            txtSummary.Text = "Kein USB-Schlüssel ausgewählt."
            UpdateStartZoneState()
            Return
        End If

        Dim validitySummary = "Gültigkeit: " & GetValiditySummary()
        Dim timeValidationSummary = "Zeitquelle: " & GetTimeValidationSummary()
        Dim keepaliveSummary = "Inaktivitätssperre: " & GetKeepaliveSummary()
        Dim autoLoginSummary = If(IsCurrentUsbAutoLogin(_selectedSlot), "Automatische Anmeldung: aktiviert", "Automatische Anmeldung: deaktiviert")
        txtDetails.Text = validitySummary & Environment.NewLine & timeValidationSummary & Environment.NewLine & keepaliveSummary & Environment.NewLine & "Nur mit dem verknüpften USB-Stick nutzbar" & Environment.NewLine & autoLoginSummary
        txtSummary.Text = "Ausgewählt: " & GetSelectedSlotDisplayName()
        UpdateStartZoneState()
    End Sub
    ''' <summary>
    ''' Picks the readiness check for the current mode; each one also sets the enabled state of that
    ''' mode's main button.
    ''' </summary>
    Private Sub UpdateStartZoneState()
        If _isCreateMode Then
            UpdateCreateStartZoneState()
        Else
            UpdateManageStartZoneState()
        End If
    End Sub

    ''' <summary>
    ''' Marks the zone ready only when GetManageMissingReason returns nothing, and ties btnSave to
    ''' that. btnDelete only needs a selected slot and a loaded envelope, so a slot can be removed
    ''' even while its inputs are invalid.
    ''' </summary>
    Private Sub UpdateManageStartZoneState()
        Dim missingReason = GetManageMissingReason()
        Dim isReady = String.IsNullOrWhiteSpace(missingReason)
        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        txtStartZoneStatus.Text = If(isReady, "Bereit zum Speichern der USB-Schlüssel-Einstellungen.", missingReason)
        txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
        btnSave.IsEnabled = isReady
        btnDelete.IsEnabled = _selectedSlot IsNot Nothing AndAlso _envelope IsNot Nothing
    End Sub

    ''' <summary>
    ''' Ties btnCreateUsbKey to GetCreateMissingReason; cancel stays enabled in every state.
    ''' </summary>
    Private Sub UpdateCreateStartZoneState()
        Dim missingReason = GetCreateMissingReason()
        Dim isReady = String.IsNullOrWhiteSpace(missingReason)
        bdStartZone.Style = TryCast(FindResource(If(isReady, "HeimdallStartZoneReady", "HeimdallStartZoneNotReady")), Style)
        txtStartZoneStatus.Text = If(isReady, "Bereit zum Erstellen des USB-Schlüssels.", missingReason)
        txtStartZoneBadge.Text = If(isReady, "BEREIT", "OFFEN")
        btnCreateUsbKey.IsEnabled = isReady
        btnCancelCreate.IsEnabled = True
        ' Checks the disk again so the remove button follows a key file created or deleted outside
        ' this view.
        Dim keyFileExists = _selectedDrive IsNot Nothing AndAlso File.Exists(GetUsbKeyFilePath(_selectedDrive))
        btnRemoveUsbKeyFile.IsEnabled = keyFileExists
    End Sub

    ''' <summary>
    ''' Checks in order and returns the first blocking reason as user text; an empty string means
    ''' Save may run.
    ''' </summary>
    Private Function GetManageMissingReason() As String
        If Not SessionManager.IsLoggedIn Then
            Return "Bitte zuerst mit einem Heimdall-Profil anmelden."
        End If
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return "Das aktive Profil ist nicht vollständig verfügbar."
        End If
        If _envelope Is Nothing Then
            Return "USB-Schlüssel konnten nicht geladen werden."
        End If
        If _selectedSlot Is Nothing Then
            Return "Bitte einen USB-Schlüssel auswählen oder einen neuen erstellen."
        End If
        Return GetEditorValidationError()
    End Function

    ''' <summary>
    ''' The slot-limit and existing-file checks come before editor validation, so a full profile or
    ''' a used stick is reported before input errors.
    ''' </summary>
    Private Function GetCreateMissingReason() As String
        If Not SessionManager.IsLoggedIn Then
            Return "Bitte zuerst mit einem Heimdall-Profil anmelden."
        End If
        If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            Return "Das aktive Profil ist nicht vollständig verfügbar."
        End If
        If GetUsbSlotCount() >= MaxUsbKeySlots Then
            Return "Dieses Profil enthält bereits drei USB-Schlüssel."
        End If
        If _selectedDrive Is Nothing Then
            Return "Bitte einen USB-Stick auswählen."
        End If
        ' A stick that already holds a key file cannot be used for creation until the file is
        ' removed with btnRemoveUsbKeyFile.
        If File.Exists(GetUsbKeyFilePath(_selectedDrive)) Then
            Return "Auf diesem USB-Stick ist bereits eine Heimdall-Schlüsseldatei vorhanden."
        End If
        Return GetEditorValidationError()
    End Function

    ''' <summary>
    ''' Shared by both modes; returns the first input problem found or an empty string.
    ''' </summary>
    Private Function GetEditorValidationError() As String
        If txtLabel IsNot Nothing AndAlso String.IsNullOrWhiteSpace(txtLabel.Text) Then
            Return "Bitte eine Beschreibung eintragen."
        End If
        If rbDateRange.IsChecked = True Then
            If Not dpValidUntil.SelectedDate.HasValue Then
                Return "Bitte ein Enddatum eintragen oder unbegrenzt wählen."
            End If
            ' Only calendar dates are compared, so the same day for start and end is allowed; a
            ' start on the 10th with an end on the 5th is rejected.
            If dpValidFrom.SelectedDate.HasValue AndAlso dpValidFrom.SelectedDate.Value.Date > dpValidUntil.SelectedDate.Value.Date Then
                Return "Der Start der Gültigkeit liegt nach dem Ende."
            End If
        End If
        Dim keepaliveDays As Integer
        ' The day count is only checked when the lock is enabled; an invalid count with the lock
        ' off does not block saving.
        If chkKeepalive.IsChecked = True AndAlso Not TryGetKeepaliveDays(keepaliveDays) Then
            Return String.Format("Die Inaktivitätssperre muss zwischen {0} und {1} Tagen liegen.", KeepaliveMinDays, KeepaliveMaxDays)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the editor values into the selected slot, saves the envelope and, when a PIN mode
    ''' change is pending on a slot that already has a PIN, applies it afterwards with the current
    ''' PIN. Reloads the list at the end so the editor shows the stored state.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If _isCreateMode OrElse _selectedSlot Is Nothing OrElse _envelope Is Nothing Then
            Return
        End If

        ' Read before anything changes: a non-zero value means the user chose a mode that differs
        ' from the active one, or chose a mode for a slot without a PIN.
        Dim pendingPinModeIndex = GetPendingPinModeIndex()
        Dim hasExistingPinForChange = pendingPinModeIndex > 0 AndAlso Services.SlotPinService.HasPin(_selectedSlot)
        Dim currentPinForModeChange As String = Nothing
        Dim validationError = GetEditorValidationError()
        If Not String.IsNullOrWhiteSpace(validationError) Then
            Dialogs.HeimdallDialogService.ShowWarning("Eingaben prüfen", validationError, Nothing)
            Return
        End If

        ' The current PIN is asked for and verified before any settings are written, so a wrong
        ' PIN or a cancelled prompt leaves the profile untouched.
        If hasExistingPinForChange Then
            currentPinForModeChange = Dialogs.PinEntryWindow.RequestModeChange()
            If currentPinForModeChange Is Nothing Then
                Return
            End If

            Try
                Services.SlotPinService.VerifyCurrentPin(SessionManager.CurrentProfilePath, _selectedSlot.SlotId, "UsbKey", currentPinForModeChange)
            Catch ex As Exception
                currentPinForModeChange = Nothing
                Dialogs.HeimdallDialogService.ShowWarning("Schutzstufe ändern", ex.Message, Nothing)
                Return
            End Try
        End If

        Try
            Dim utcNow = DateTime.UtcNow

            Dim label = GetEditorLabel()

            _selectedSlot.Label = label
            _selectedSlot.DisplayName = label

            Dim currentKeyId As String
            Dim slotId As String

            ' Unlimited validity drops both bounds and stores "Unlimited" as the time mode, which
            ' GetTimeValidationDisplayText shows as "not required".
            If rbUnlimited.IsChecked = True Then
                _selectedSlot.UnlimitedValidity = True
                _selectedSlot.ValidFromUtc = Nothing
                _selectedSlot.ValidUntilUtc = Nothing
                _selectedSlot.TimeValidationMode = "Unlimited"
            Else
                _selectedSlot.UnlimitedValidity = False
                _selectedSlot.ValidFromUtc = ToUtcDate(dpValidFrom.SelectedDate)
                _selectedSlot.ValidUntilUtc = ToUtcEndOfDay(dpValidUntil.SelectedDate)
                _selectedSlot.TimeValidationMode = GetSelectedTimeValidationMode()
            End If

            _selectedSlot.InactivityLockEnabled = CBool(chkKeepalive.IsChecked)
            ' Enabling the lock seeds LastSeenUtc with now when it is missing, because StateText
            ' and IsSlotEligibleForAutoLogin treat a lock without LastSeenUtc as invalid;
            ' disabling clears it and stores 0 days.
            If _selectedSlot.InactivityLockEnabled Then
                _selectedSlot.MaxInactiveDays = GetSelectedKeepaliveDays()
                If _selectedSlot.LastSeenUtc Is Nothing Then
                    _selectedSlot.LastSeenUtc = utcNow
                End If
            Else
                _selectedSlot.MaxInactiveDays = 0
                _selectedSlot.LastSeenUtc = Nothing
            End If

            ' Every slot saved from this view is marked as requiring the USB hardware binding, the
            ' same value CreateUsbKeyAndProfileSlot passes for new slots.
            _selectedSlot.UsbHardwareBindingRequired = True
            _selectedSlot.UpdatedAtUtc = utcNow
            _envelope.UpdatedAtUtc = utcNow
            ' Key and slot ids are copied before saving so the reload and the PIN mode change
            ' below do not depend on _selectedSlot, which LoadSlots clears.
            currentKeyId = _selectedSlot.KeyId
            slotId = _selectedSlot.SlotId

            Services.ProfileFileService.SaveEnvelope(SessionManager.CurrentProfilePath, _envelope)

            ' Runs only after the settings were saved, so a failing mode change is reported as a
            ' partial success and the list is reloaded to show what was stored.
            If hasExistingPinForChange Then
                Try
                    Services.SlotPinService.ChangeMode(SessionManager.CurrentProfilePath, slotId, "UsbKey", currentPinForModeChange, CType(pendingPinModeIndex, Models.SlotPinMode))
                Catch ex As Exception
                    LoadSlots(currentKeyId)
                    SetStatus("USB-Schlüssel-Einstellungen gespeichert. Die PIN-Schutzstufe konnte nicht geändert werden.")
                    Dialogs.HeimdallDialogService.ShowWarning("Schutzstufe nicht geändert", "Die USB-Schlüssel-Einstellungen wurden gespeichert, aber die PIN-Schutzstufe konnte nicht geändert werden:" & Environment.NewLine & ex.Message, Nothing)
                    Return
                End Try
            End If

            LoadSlots(currentKeyId)
            If hasExistingPinForChange Then
                SetStatus("USB-Schlüssel-Einstellungen und PIN-Schutzstufe gespeichert.")
            ElseIf pendingPinModeIndex > 0 Then
                RestorePendingPinMode(pendingPinModeIndex)
                SetStatus("USB-Schlüssel-Einstellungen gespeichert. Richte jetzt eine PIN für die gewählte Schutzstufe ein.")
            Else
                SetStatus("USB-Schlüssel-Einstellungen gespeichert.")
            End If
        Catch ex As Exception
            MessageBox.Show("Die USB-Schlüssel-Einstellungen konnten nicht gespeichert werden:" & Environment.NewLine & ex.Message, "Speichern fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Drops the local reference to the entered PIN on every exit path from this block.
            currentPinForModeChange = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected slot from the envelope after a confirmation that defaults to No,
    ''' renumbers the remaining slots, saves, clears a matching auto-login setting and reloads. The
    ''' key file on the stick is not touched.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        If _isCreateMode OrElse _selectedSlot Is Nothing OrElse _envelope Is Nothing OrElse _envelope.UsbKeySlots Is Nothing Then
            Return
        End If

        Dim slotName = GetSelectedSlotDisplayName()
        Dim options = New Dialogs.HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "USB-Schlüssel aus Profil entfernen",
            .Message = "Soll der USB-Schlüssel wirklich aus diesem Profil entfernt werden?" & Environment.NewLine & Environment.NewLine &
                       slotName & Environment.NewLine & Environment.NewLine &
                       "Die Schlüsseldatei auf dem USB-Stick bleibt bestehen.",
            .DialogType = Dialogs.HeimdallDialogType.Warning,
            .CustomButtons = New List(Of Dialogs.HeimdallDialogButtonDefinition) From {
                New Dialogs.HeimdallDialogButtonDefinition("Aus Profil entfernen", Dialogs.HeimdallDialogResult.Yes),
                New Dialogs.HeimdallDialogButtonDefinition("Nichts ändern", Dialogs.HeimdallDialogResult.No)
            },
            .DefaultResult = Dialogs.HeimdallDialogResult.No,
            .CancelResult = Dialogs.HeimdallDialogResult.No,
            .IsDestructiveAction = True,
            .MinDialogWidth = 600,
            .MaxDialogWidth = 820
        }

        ' Anything other than an explicit Yes, including Nothing or closing the dialog, aborts
        ' without changes.
        Dim response = Dialogs.HeimdallDialogService.Show(options)
        If response Is Nothing OrElse response.Result <> Dialogs.HeimdallDialogResult.Yes Then
            Return
        End If

        Try
            Dim removedKeyId = _selectedSlot.KeyId
            ' Captured before removal because IsCurrentUsbAutoLogin needs the slot's KeyId and the
            ' auto-login state is cleaned up only after saving succeeds.
            Dim removeWasAutoLogin = IsCurrentUsbAutoLogin(_selectedSlot)
            _envelope.UsbKeySlots.Remove(_selectedSlot)

            ' Remaining non-null slots are renumbered from 1 in their existing order; with indices
            ' 1, 2, 3 and slot 2 removed, slot 3 becomes 2.
            Dim index = 1
            For Each slotItem In _envelope.UsbKeySlots.Where(Function(s As WPFLernenUI.Heimdall.Models.MasterKeySlot) s IsNot Nothing).OrderBy(Function(s As WPFLernenUI.Heimdall.Models.MasterKeySlot) s.SlotIndex)
                slotItem.SlotIndex = index
                slotItem.UpdatedAtUtc = DateTime.UtcNow
                index += 1
            Next

            _envelope.UpdatedAtUtc = DateTime.UtcNow
            Services.ProfileFileService.SaveEnvelope(SessionManager.CurrentProfilePath, _envelope)
            ' Local auto-login is cleared only after the envelope was saved and only when it
            ' pointed at the removed key.
            If removeWasAutoLogin AndAlso Not String.IsNullOrWhiteSpace(removedKeyId) Then
                Services.LocalUiStateService.ClearUsbAutoLoginIfMatches(SessionManager.CurrentProfilePath, removedKeyId)
            End If
            SetStatus("USB-Schlüssel aus dem Profil entfernt. Die Schlüsseldatei auf dem USB-Stick wurde nicht gelöscht.")
            ' Reloaded without a key id, so the first remaining slot is selected.
            LoadSlots()
        Catch ex As Exception
            MessageBox.Show("Der USB-Schlüssel konnte nicht aus dem Profil entfernt werden:" & Environment.NewLine & ex.Message, "Entfernen fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Rechecks readiness at click time because the drive or slot count may have changed since the
    ''' button was enabled; on success it leaves create mode and selects the new key.
    ''' </summary>
    Private Sub btnCreateUsbKey_Click(sender As Object, e As RoutedEventArgs)
        If Not _isCreateMode Then
            Return
        End If

        Dim missingReason = GetCreateMissingReason()
        If Not String.IsNullOrWhiteSpace(missingReason) Then
            Dialogs.HeimdallDialogService.ShowWarning("USB-Schlüssel kann nicht erstellt werden", missingReason, Nothing)
            UpdateStartZoneState()
            Return
        End If

        Try
            ' On failure create mode stays active, so the user can fix the drive or inputs and
            ' retry.
            Dim newKeyId = CreateUsbKeyAndProfileSlot()
            SetStatus("USB-Schlüssel erfolgreich erstellt und mit dem Profil verknüpft.")
            ExitCreateMode(newKeyId)
        Catch ex As Exception
            SetStatus("USB-Schlüssel konnte nicht erstellt werden.")
            MessageBox.Show("Der USB-Schlüssel konnte nicht erstellt werden:" & Environment.NewLine & ex.Message, "Erstellung fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
            UpdateStartZoneState()
        End Try
    End Sub

    ''' <summary>
    ''' Copies the session's root secret, requires exactly 32 bytes, builds the slot options from
    ''' the editor and calls AddUsbKeySlot with the drive root; returns the new key id. The secret
    ''' copy is zeroed in Finally on every path, including the throws.
    ''' </summary>
    Private Function CreateUsbKeyAndProfileSlot() As String

        Dim keyMaterial As Byte() = Nothing
        Try
            keyMaterial = SessionManager.GetRootSecretCopy()
            If keyMaterial Is Nothing OrElse keyMaterial.Length <> 32 Then
                Throw New InvalidOperationException("Der Profil-Schlüssel ist nicht verfügbar.")
            End If

            ' BuildUsbKeyFilePath creates the key folder on the stick as a side effect, so the
            ' folder exists before AddUsbKeySlot runs; the existence check here repeats the
            ' readiness check right before writing.
            If File.Exists(BuildUsbKeyFilePath(_selectedDrive)) Then
                Throw New IOException("Auf diesem USB-Stick ist bereits ein Heimdall-USB-Schlüssel vorhanden.")
            End If

            ' Validity and time fields follow the same rules as btnSave_Click: unlimited validity
            ' leaves the bounds empty and uses "Unlimited", and a disabled lock stores 0 days.
            Dim slotOptions As New Services.UsbKeySlotCreationOptions() With {
                .Label = GetEditorLabel(),
                .ValidFromUtc = If(rbUnlimited.IsChecked = True, Nothing, ToUtcDate(dpValidFrom.SelectedDate)),
                .ValidUntilUtc = If(rbUnlimited.IsChecked = True, Nothing, ToUtcEndOfDay(dpValidUntil.SelectedDate)),
                .UnlimitedValidity = CBool(rbUnlimited.IsChecked),
                .TimeValidationMode = If(rbUnlimited.IsChecked = True, "Unlimited", GetSelectedTimeValidationMode()),
                .InactivityLockEnabled = CBool(chkKeepalive.IsChecked),
                .MaxInactiveDays = If(chkKeepalive.IsChecked = True, GetSelectedKeepaliveDays(), 0),
                .UsbHardwareBindingRequired = True
            }

            Dim createdKeyId As String = Nothing
            Dim createdSlotId As String = Nothing
            Dim createdError As String = Nothing

            ' AddUsbKeySlot reports failure through its Boolean result and error text; both become
            ' an exception so btnCreateUsbKey_Click shows one failure path.
            If Not Services.ProfileFileService.AddUsbKeySlot(SessionManager.CurrentProfilePath, _selectedDrive.RootDirectory.FullName, keyMaterial, slotOptions, createdKeyId, createdSlotId, createdError) Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(createdError), "Die Zuordnung zum Profil konnte nicht gespeichert werden.", createdError))
            End If

            Return createdKeyId
        Finally
            SecureZeroSafe(keyMaterial)
        End Try
    End Function

    ''' <summary>
    ''' Create-mode action that deletes only the key file on the selected stick after confirmation;
    ''' the profile slot stays, so a removed file leaves any existing link in the profile.
    ''' </summary>
    Private Sub btnRemoveUsbKeyFile_Click(sender As Object, e As RoutedEventArgs)
        If Not _isCreateMode OrElse _selectedDrive Is Nothing Then
            Return
        End If

        Dim keyFilePath = GetUsbKeyFilePath(_selectedDrive)
        ' The file may have vanished since the button was enabled; the details and buttons are
        ' refreshed instead of showing a dialog.
        If Not File.Exists(keyFilePath) Then
            SetStatus("Auf dem ausgewählten USB-Stick wurde keine Heimdall-Schlüsseldatei gefunden.")
            UpdateCreateDriveDetails()
            UpdateStartZoneState()
            Return
        End If

        Dim options = New Dialogs.HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Schlüsseldatei vom Stick entfernen",
            .Message = "Soll die Heimdall-Schlüsseldatei wirklich vom ausgewählten USB-Stick gelöscht werden?" & Environment.NewLine & Environment.NewLine &
                       keyFilePath & Environment.NewLine & Environment.NewLine &
                       "Eine vorhandene Zuordnung im Profil bleibt dabei erhalten.",
            .DialogType = Dialogs.HeimdallDialogType.Warning,
            .CustomButtons = New List(Of Dialogs.HeimdallDialogButtonDefinition) From {
                New Dialogs.HeimdallDialogButtonDefinition("Schlüsseldatei entfernen", Dialogs.HeimdallDialogResult.Yes),
                New Dialogs.HeimdallDialogButtonDefinition("Nichts ändern", Dialogs.HeimdallDialogResult.No)
            },
            .DefaultResult = Dialogs.HeimdallDialogResult.No,
            .CancelResult = Dialogs.HeimdallDialogResult.No,
            .IsDestructiveAction = True,
            .MinDialogWidth = 600,
            .MaxDialogWidth = 820
        }

        Dim response = Dialogs.HeimdallDialogService.Show(options)
        If response Is Nothing OrElse response.Result <> Dialogs.HeimdallDialogResult.Yes Then
            Return
        End If

        ' Root path is read before deleting so the same stick can be reselected after the drive
        ' list is rebuilt.
        Dim driveRoot = _selectedDrive.RootDirectory.FullName
        Try
            File.Delete(keyFilePath)
            SetStatus("Schlüsseldatei wurde vom USB-Stick entfernt. Die Profilzuordnung blieb unverändert.")
        Catch ex As Exception
            MessageBox.Show("Die Schlüsseldatei konnte nicht vom USB-Stick entfernt werden:" & Environment.NewLine & ex.Message, "Löschen fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Runs whether the delete succeeded or failed, so the details and buttons show the file's
        ' actual state.
        LoadUsbDrives(driveRoot)
    End Sub

    ''' <summary>
    ''' Builds the path without touching the disk; used for existence checks and deletion.
    ''' </summary>
    Private Function GetUsbKeyFilePath(drive As DriveInfo) As String
        Return Path.Combine(drive.RootDirectory.FullName, UsbKeyFolderName, UsbKeyFileName)
    End Function

    ''' <summary>
    ''' Same path as GetUsbKeyFilePath, but creates the folder first; used only in the creation
    ''' path.
    ''' </summary>
    Private Function BuildUsbKeyFilePath(drive As DriveInfo) As String
        Dim folder = Path.Combine(drive.RootDirectory.FullName, UsbKeyFolderName)
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, UsbKeyFileName)
    End Function

    ''' <summary>
    ''' Also fires while InitializeComponent builds the combo, before txtPinProtection exists, hence
    ''' the null check.
    ''' </summary>
    Private Sub PinProtectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If txtPinProtection Is Nothing Then
            Return
        End If

        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' The description is chosen from the selected ComboBoxItem's Tag; an item without a known tag,
    ''' including the first entry, shows the generic hint.
    ''' </summary>
    Private Sub UpdatePinDescription()
        Dim selectedItem = TryCast(cmbPinProtection.SelectedItem, ComboBoxItem)
        Dim pinMode = If(selectedItem Is Nothing, Nothing, selectedItem.Tag?.ToString())

        Select Case If(pinMode, String.Empty)
            Case "Delay"
                txtPinProtection.Text = "Nach falscher PIN beträgt die Wartezeit 5, 15, 30 und danach jeweils 60 Sekunden."
            Case "TimedLock"
                txtPinProtection.Text = "Nach drei Fehlversuchen wird die Schlüsselanmeldung für 15 Minuten gesperrt."
            Case "ProfileLock"
                txtPinProtection.Text = "Nach drei falschen PIN-Eingaben bleibt die Schlüsselanmeldung gesperrt. Im angemeldeten Profil kannst du die PIN ändern oder deaktivieren."
            Case "Paranoia"
                txtPinProtection.Text = "Der Login-Slot wird vor der PIN-Abfrage entfernt. Nur die richtige PIN stellt ihn wieder her. Eine falsche PIN, Abbruch oder Ausschalten lassen ihn entfernt; das Profilpasswort ermöglicht weiterhin den Zugang."
            Case Else
                txtPinProtection.Text = "Wähle eine Schutzstufe. Zum Übernehmen die PIN einrichten oder ändern."
        End Select
    End Sub

    ''' <summary>
    ''' The PIN section is enabled only in manage mode with a session and a slot that is enabled and
    ''' not revoked. With an existing PIN the combo shows the stored mode, so combo indices must
    ''' match the numeric SlotPinMode values.
    ''' </summary>
    Private Sub UpdatePinEditor(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot)
        If bdPinProtectionSection Is Nothing Then
            Return
        End If

        Dim canConfigurePin = Not _isCreateMode AndAlso SessionManager.IsLoggedIn AndAlso
            slot IsNot Nothing AndAlso slot.Enabled AndAlso Not slot.Revoked
        bdPinProtectionSection.IsEnabled = canConfigurePin

        If Not canConfigurePin Then
            cmbPinProtection.SelectedIndex = 0
        ElseIf Services.SlotPinService.HasPin(slot) Then
            cmbPinProtection.SelectedIndex = CInt(slot.PinProtection.Mode)
        Else
            cmbPinProtection.SelectedIndex = 0
        End If

        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' Explains the combo choice against the stored state: index 0, the stored mode with a PIN, or
    ''' a different mode that takes effect either on Save (PIN exists) or after setting up a PIN.
    ''' </summary>
    Private Sub UpdatePinStatusForSelection()
        If txtPinStatus Is Nothing Then
            Return
        End If

        If bdPinProtectionSection Is Nothing OrElse Not bdPinProtectionSection.IsEnabled OrElse _selectedSlot Is Nothing Then
            txtPinStatus.Text = "Bitte einen aktiven USB-Schlüssel auswählen."
            Return
        End If

        Dim selectedModeIndex = cmbPinProtection.SelectedIndex
        Dim hasPin = Services.SlotPinService.HasPin(_selectedSlot)
        If selectedModeIndex <= 0 Then
            txtPinStatus.Text = If(hasPin, "PIN-Schutz ist aktiv. Wähle eine Schutzstufe, um ihn zu ändern.", "Dieser USB-Schlüssel ist derzeit nicht mit einer PIN geschützt.")
        ElseIf hasPin AndAlso selectedModeIndex = CInt(_selectedSlot.PinProtection.Mode) Then
            txtPinStatus.Text = "PIN-Schutz ist für diesen USB-Schlüssel aktiv."
        Else
            txtPinStatus.Text = If(hasPin, "Die gewählte Schutzstufe wird beim Speichern nach Eingabe der bestehenden PIN übernommen.", "Die gewählte Schutzstufe ist noch nicht aktiv. Richte dafür eine PIN ein.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the combo index only when it names a mode not yet active; with active mode 2,
    ''' choosing 3 gives 3, choosing 2 or index 0 gives 0.
    ''' </summary>
    Private Function GetPendingPinModeIndex() As Integer
        If _selectedSlot Is Nothing OrElse cmbPinProtection Is Nothing Then
            Return 0
        End If

        Dim selectedModeIndex = cmbPinProtection.SelectedIndex
        If selectedModeIndex <= 0 Then
            Return 0
        End If

        If Services.SlotPinService.HasPin(_selectedSlot) AndAlso selectedModeIndex = CInt(_selectedSlot.PinProtection.Mode) Then
            Return 0
        End If

        Return selectedModeIndex
    End Function

    ''' <summary>
    ''' Used after a reload reset the combo; it does nothing when the section is disabled, for
    ''' example when the slot is revoked.
    ''' </summary>
    Private Sub RestorePendingPinMode(modeIndex As Integer)
        If modeIndex <= 0 OrElse cmbPinProtection Is Nothing OrElse bdPinProtectionSection Is Nothing OrElse Not bdPinProtectionSection.IsEnabled Then
            Return
        End If

        cmbPinProtection.SelectedIndex = modeIndex
        UpdatePinDescription()
        UpdatePinStatusForSelection()
        UpdatePinActions()
    End Sub

    ''' <summary>
    ''' Create is offered only without a PIN and with a mode chosen, change only with a PIN and a
    ''' mode chosen, and disable whenever a PIN exists.
    ''' </summary>
    Private Sub UpdatePinActions()
        Dim canConfigurePin = bdPinProtectionSection IsNot Nothing AndAlso bdPinProtectionSection.IsEnabled AndAlso _selectedSlot IsNot Nothing
        Dim hasPin = canConfigurePin AndAlso Services.SlotPinService.HasPin(_selectedSlot)
        Dim hasPendingModeSelection = cmbPinProtection IsNot Nothing AndAlso cmbPinProtection.SelectedIndex > 0

        btnPinCreate.IsEnabled = canConfigurePin AndAlso Not hasPin AndAlso hasPendingModeSelection
        btnPinChange.IsEnabled = hasPin AndAlso hasPendingModeSelection
        ' The change button is relabelled to adopt the mode when the chosen mode differs from the
        ' active one; PinActionClick then only changes the mode.
        btnPinChange.Content = If(hasPin AndAlso hasPendingModeSelection AndAlso cmbPinProtection.SelectedIndex <> CInt(_selectedSlot.PinProtection.Mode), "Schutzstufe übernehmen", "PIN ändern")
        btnPinDisable.IsEnabled = hasPin
    End Sub

    ''' <summary>
    ''' Shared handler for the create, change and disable buttons; the sender's Tag "Disable" marks
    ''' disabling. Each path reloads the list so the PIN state shown matches what was stored.
    ''' </summary>
    Private Sub PinActionClick(sender As Object, e As RoutedEventArgs)
        If Not SessionManager.IsLoggedIn OrElse _selectedSlot Is Nothing Then
            UpdatePinEditor(Nothing)
            Return
        End If
        ' Every PIN path ends in LoadSlots, which refills the editor from the stored slot and
        ' would discard unsaved edits, so pending changes block the action.
        If HasPendingUsbSettingsChanges() Then
            Dialogs.HeimdallDialogService.ShowWarning("Änderungen zuerst speichern", "Speichere oder verwirf zuerst die geänderten USB-Schlüssel-Einstellungen. Danach kannst du den PIN-Schutz bearbeiten.", Nothing)
            Return
        End If

        Dim disablePin = String.Equals(CStr(DirectCast(sender, Button).Tag), "Disable", StringComparison.Ordinal)
        Dim hasPin = Services.SlotPinService.HasPin(_selectedSlot)
        ' Disabling keeps the slot's current mode, or TimedLock when no PinProtection exists;
        ' otherwise the combo index is cast to SlotPinMode, relying on the same index-to-value
        ' order as UpdatePinEditor.
        Dim selectedMode = CType(If(disablePin, If(_selectedSlot.PinProtection Is Nothing, Models.SlotPinMode.TimedLock, _selectedSlot.PinProtection.Mode), cmbPinProtection.SelectedIndex), Models.SlotPinMode)
        ' A mode-only change keeps the existing PIN and only needs it for verification through
        ' RequestModeChange.
        Dim changeModeOnly = hasPin AndAlso Not disablePin AndAlso selectedMode <> _selectedSlot.PinProtection.Mode
        Dim actionLabel As String
        If disablePin Then
            actionLabel = "PIN deaktivieren"
        ElseIf changeModeOnly Then
            actionLabel = "Schutzstufe ändern"
        Else
            actionLabel = If(hasPin, "PIN ändern", "PIN einrichten")
        End If

        If changeModeOnly Then
            Dim currentPin = Dialogs.PinEntryWindow.RequestModeChange()
            If currentPin Is Nothing Then
                Return
            End If

            Dim changedKeyId = _selectedSlot.KeyId
            Try
                Services.SlotPinService.ChangeMode(SessionManager.CurrentProfilePath, _selectedSlot.SlotId, "UsbKey", currentPin, selectedMode)
                LoadSlots(changedKeyId)
                Dialogs.HeimdallDialogService.ShowSuccess(actionLabel, "Die neue Schutzstufe ist aktiv. Deine PIN bleibt unverändert.", Nothing, 0)
            Catch ex As Exception
                LoadSlots(changedKeyId)
                Dialogs.HeimdallDialogService.ShowWarning(actionLabel, ex.Message, Nothing)
            Finally
                currentPin = Nothing
            End Try
            Return
        End If

        ' The dialog is told whether disabling is requested and whether the target mode is
        ' Paranoia; Nothing means the user cancelled.
        Dim changeRequest = Dialogs.PinEntryWindow.RequestChange(actionLabel, disablePin, selectedMode = Models.SlotPinMode.Paranoia)
        If changeRequest Is Nothing Then
            Return
        End If

        Dim pinKeyId = _selectedSlot.KeyId
        Try
            ' The same Configure call serves create, change and disable; for disabling, the new
            ' PIN value comes from the dialog result and the mode stays unchanged.
            Services.SlotPinService.Configure(SessionManager.CurrentProfilePath, _selectedSlot.SlotId, "UsbKey", changeRequest.NewPin, selectedMode)
            LoadSlots(pinKeyId)
            Dialogs.HeimdallDialogService.ShowSuccess(actionLabel, If(disablePin, "Der PIN-Schutz wurde deaktiviert. Die Anmeldung ist wieder mit dem USB-Schlüssel allein möglich.", "Der PIN-Schutz wurde gespeichert. Die nächste Anmeldung mit diesem USB-Schlüssel benötigt die PIN."), Nothing, 0)
        Catch ex As System.Security.Cryptography.CryptographicException
            LoadSlots(pinKeyId)
            Dialogs.HeimdallDialogService.ShowWarning(actionLabel, "Die Schlüsseldaten passen nicht zur aktiven Sitzung oder wurden verändert. Bitte erneut anmelden.", Nothing)
        Catch ex As Exception
            LoadSlots(pinKeyId)
            Dialogs.HeimdallDialogService.ShowWarning(actionLabel, ex.Message, Nothing)
        Finally
            ' Both PIN-related fields of the request are cleared on every path once Configure has
            ' returned or thrown.
            changeRequest.Credential = Nothing
            changeRequest.NewPin = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Compares editor values with the selected slot to tell whether Save would change anything;
    ''' only fields that matter for the current choices are compared, so dates are ignored under
    ''' unlimited validity and days when the lock is off.
    ''' </summary>
    Private Function HasPendingUsbSettingsChanges() As Boolean
        If _selectedSlot Is Nothing Then
            Return False
        End If

        ' Uses the same fallback as GetEditorLabel, so a slot with no label and an empty text box
        ' does not count as changed.
        Dim originalLabel = If(Not String.IsNullOrWhiteSpace(_selectedSlot.Label), _selectedSlot.Label, _selectedSlot.DisplayName)
        If String.IsNullOrWhiteSpace(originalLabel) Then
            originalLabel = "USB-Schlüssel"
        End If

        If Not String.Equals(GetEditorLabel(), originalLabel, StringComparison.Ordinal) Then
            Return True
        End If

        Dim unlimitedValidity As Boolean = CBool(rbUnlimited.IsChecked)
        If unlimitedValidity <> _selectedSlot.UnlimitedValidity Then
            Return True
        End If

        If Not unlimitedValidity Then
            ' The stored UTC bounds go through ToLocalDate, the conversion FillEditor used, so an
            ' untouched picker compares equal.
            If Not Nullable.Equals(dpValidFrom.SelectedDate, ToLocalDate(_selectedSlot.ValidFromUtc)) Then
                Return True
            End If
            If Not Nullable.Equals(dpValidUntil.SelectedDate, ToLocalDate(_selectedSlot.ValidUntilUtc)) Then
                Return True
            End If
            If Not String.Equals(GetSelectedTimeValidationMode(), _selectedSlot.TimeValidationMode, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Dim keepalive As Boolean = CBool(chkKeepalive.IsChecked)
        If keepalive <> _selectedSlot.InactivityLockEnabled Then
            Return True
        End If
        ' GetSelectedKeepaliveDays falls back to 30 for invalid input, so an invalid box against a
        ' stored 30 is not seen as a change.
        If keepalive AndAlso GetSelectedKeepaliveDays() <> _selectedSlot.MaxInactiveDays Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Applies the change at once through LocalUiStateService, outside Save; ignored during
    ''' programmatic updates, in create mode and without a selection.
    ''' </summary>
    Private Sub AutoLoginChanged(sender As Object, e As RoutedEventArgs)
        If _isLoading OrElse _isCreateMode OrElse _selectedSlot Is Nothing Then
            Return
        End If

        Dim profilePath = SessionManager.CurrentProfilePath
        Dim keyId = _selectedSlot.KeyId
        ' A missing profile path or key id cannot be recorded, so the checkbox is put back to the
        ' stored state.
        If String.IsNullOrWhiteSpace(profilePath) OrElse String.IsNullOrWhiteSpace(keyId) Then
            RestoreAutoLoginCheckbox()
            SetStatus("Die automatische Anmeldung konnte nicht geändert werden: Die Zuordnung des USB-Schlüssels ist unvollständig.")
            Return
        End If

        If chkAutoLogin.IsChecked = True Then
            ' The eligibility check is repeated because the slot may have expired or locked since
            ' the editor was filled; the checkbox is unticked under _isLoading so this handler
            ' does not run again.
            If Not IsSlotEligibleForAutoLogin(_selectedSlot) Then
                Dim previousLoadingState = _isLoading
                _isLoading = True
                Try
                    chkAutoLogin.IsChecked = False
                Finally
                    _isLoading = previousLoadingState
                End Try
                SetStatus("Die automatische Anmeldung kann nur mit einem gültigen und aktiven USB-Schlüssel eingerichtet werden.")
                UpdateAutoLoginEditorState(True)
                UpdateDetails()
                Return
            End If

            ' Checking registers this key; failure puts the checkbox back to the stored state.
            If Services.LocalUiStateService.SetUsbAutoLogin(profilePath, keyId) Then
                SetStatus("Automatische Anmeldung mit diesem USB-Schlüssel aktiviert.")
            Else
                RestoreAutoLoginCheckbox()
                SetStatus("Die automatische Anmeldung konnte nicht gespeichert werden.")
            End If
        Else
            ' Unchecking clears the setting only when it points at this key; a False result is
            ' treated as failure and the checkbox is restored.
            If Services.LocalUiStateService.ClearUsbAutoLoginIfMatches(profilePath, keyId) Then
                SetStatus("Automatische Anmeldung mit diesem USB-Schlüssel deaktiviert.")
            Else
                RestoreAutoLoginCheckbox()
                SetStatus("Die automatische Anmeldung konnte nicht entfernt werden.")
            End If
        End If

        UpdateAutoLoginEditorState(True)
        UpdateDetails()
    End Sub

    ''' <summary>
    ''' Sets the checkbox from the stored auto-login state and picks one of three explanations:
    ''' current key, eligible key, or unusable key.
    ''' </summary>
    Private Sub UpdateAutoLoginEditor(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot)
        If chkAutoLogin Is Nothing Then
            Return
        End If

        Dim isCurrent = IsCurrentUsbAutoLogin(slot)
        chkAutoLogin.IsChecked = isCurrent
        If isCurrent Then
            txtAutoLoginInfo.Text = "Dieser USB-Schlüssel wird auf diesem Computer für die automatische Anmeldung verwendet. Das Deaktivieren entfernt diese Einstellung sofort."
        ElseIf IsSlotEligibleForAutoLogin(slot) Then
            txtAutoLoginInfo.Text = "Auf diesem Computer kann nur ein USB-Schlüssel für die automatische Anmeldung ausgewählt sein. Das Aktivieren ersetzt die bisherige Auswahl sofort."
        Else
            txtAutoLoginInfo.Text = "Dieser USB-Schlüssel ist nicht gültig oder nicht aktiv und kann deshalb nicht für die automatische Anmeldung verwendet werden."
        End If
    End Sub

    ''' <summary>
    ''' The checkbox stays usable for the current auto-login key even when it is no longer eligible,
    ''' so the user can still switch it off.
    ''' </summary>
    Private Sub UpdateAutoLoginEditorState(editorEnabled As Boolean)
        If chkAutoLogin Is Nothing Then
            Return
        End If

        If _isCreateMode OrElse Not editorEnabled OrElse _selectedSlot Is Nothing Then
            chkAutoLogin.IsEnabled = False
            Return
        End If

        Dim isCurrent = IsCurrentUsbAutoLogin(_selectedSlot)
        chkAutoLogin.IsEnabled = isCurrent OrElse IsSlotEligibleForAutoLogin(_selectedSlot)
    End Sub

    ''' <summary>
    ''' Re-reads the stored state under _isLoading so resetting the checkbox does not trigger
    ''' AutoLoginChanged again.
    ''' </summary>
    Private Sub RestoreAutoLoginCheckbox()
        Dim previousLoadingState = _isLoading
        _isLoading = True
        Try
            chkAutoLogin.IsChecked = IsCurrentUsbAutoLogin(_selectedSlot)
        Finally
            _isLoading = previousLoadingState
        End Try
    End Sub

    ''' <summary>
    ''' False when the slot, profile path or key id is missing; otherwise LocalUiStateService
    ''' decides.
    ''' </summary>
    Private Function IsCurrentUsbAutoLogin(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot) As Boolean
        If slot Is Nothing OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) OrElse String.IsNullOrWhiteSpace(slot.KeyId) Then
            Return False
        End If
        Return Services.LocalUiStateService.IsUsbAutoLogin(SessionManager.CurrentProfilePath, slot.KeyId)
    End Function

    ''' <summary>
    ''' Applies the same rules as UsbSlotListItem.StateText: not revoked, enabled, inside the
    ''' validity window and not locked for inactivity.
    ''' </summary>
    Private Shared Function IsSlotEligibleForAutoLogin(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot) As Boolean
        If slot Is Nothing OrElse String.IsNullOrWhiteSpace(slot.KeyId) OrElse slot.Revoked OrElse Not slot.Enabled Then
            Return False
        End If

        Dim now = DateTime.UtcNow
        ' ValidFromUtc is checked even for unlimited slots, while the end date only counts for
        ' date-range slots.
        If slot.ValidFromUtc.HasValue AndAlso now < slot.ValidFromUtc.Value Then
            Return False
        End If
        If Not slot.UnlimitedValidity AndAlso slot.ValidUntilUtc.HasValue AndAlso now > slot.ValidUntilUtc.Value Then
            Return False
        End If
        ' An enabled lock without LastSeenUtc or with a non-positive day count makes the slot
        ' ineligible; btnSave_Click seeds LastSeenUtc to avoid that.
        If slot.InactivityLockEnabled Then
            If Not slot.LastSeenUtc.HasValue OrElse slot.MaxInactiveDays <= 0 Then
                Return False
            End If
            ' With LastSeenUtc on the 1st at 10:00 and 30 days, the slot becomes ineligible after
            ' the 31st at 10:00.
            If now > slot.LastSeenUtc.Value.AddDays(slot.MaxInactiveDays) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Trimmed label, or the fixed default when the box is blank, so a blank label never reaches
    ''' the slot.
    ''' </summary>
    Private Function GetEditorLabel() As String
        If txtLabel Is Nothing OrElse String.IsNullOrWhiteSpace(txtLabel.Text) Then
            Return "USB-Schlüssel"
        End If
        Return txtLabel.Text.Trim()
    End Function

    Private Function GetValiditySummary() As String
        If rbUnlimited.IsChecked = True Then
            Return "unbegrenzt"
        End If

        ' A missing start reads as "immediately" and a missing end as "not set"; dates are
        ' formatted day.month.year.
        Dim fromText = If(dpValidFrom.SelectedDate.HasValue, dpValidFrom.SelectedDate.Value.ToString("dd.MM.yyyy"), "sofort")
        Dim toText = If(dpValidUntil.SelectedDate.HasValue, dpValidUntil.SelectedDate.Value.ToString("dd.MM.yyyy"), "nicht gesetzt")
        Return "von " & fromText & " bis " & toText
    End Function

    Private Function GetTimeValidationSummary() As String
        If rbUnlimited.IsChecked = True Then
            Return "nicht erforderlich"
        End If
        Return GetTimeValidationDisplayText(GetSelectedTimeValidationMode())
    End Function

    Private Function GetKeepaliveSummary() As String
        If Not chkKeepalive.IsChecked = True Then
            Return "deaktiviert"
        End If
        Return "nach " & GetSelectedKeepaliveDays().ToString() & " Tagen ohne erfolgreiche Nutzung"
    End Function

    ''' <summary>
    ''' Prefers the live text box so the summary and delete dialog follow unsaved edits, then the
    ''' stored label, display name and shortened key id.
    ''' </summary>
    Private Function GetSelectedSlotDisplayName() As String
        If _selectedSlot Is Nothing Then
            Return "-"
        End If

        If txtLabel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtLabel.Text) Then
            Return txtLabel.Text.Trim()
        End If

        If Not String.IsNullOrWhiteSpace(_selectedSlot.Label) Then
            Return _selectedSlot.Label
        End If

        If Not String.IsNullOrWhiteSpace(_selectedSlot.DisplayName) Then
            Return _selectedSlot.DisplayName
        End If

        If Not String.IsNullOrWhiteSpace(_selectedSlot.KeyId) Then
            Return ShortKey(_selectedSlot.KeyId)
        End If

        Return "USB-Schlüssel"
    End Function

    ''' <summary>
    ''' Only two modes come from the radios; "Unlimited" is set by the save and create paths when
    ''' validity is unlimited.
    ''' </summary>
    Private Function GetSelectedTimeValidationMode() As String
        If rbInternetTime.IsChecked = True Then
            Return "InternetRequired"
        End If
        Return "SystemClock"
    End Function

    ''' <summary>
    ''' Any value other than "InternetRequired", including Nothing or "Unlimited", selects computer
    ''' time.
    ''' </summary>
    Private Sub SelectTimeValidationMode(value As String)
        Dim mode = (If(value, String.Empty)).Trim()
        If String.Equals(mode, "InternetRequired", StringComparison.OrdinalIgnoreCase) Then
            rbInternetTime.IsChecked = True
        Else
            rbSystemTime.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Unknown or empty values show as computer time, matching SelectTimeValidationMode.
    ''' </summary>
    Private Shared Function GetTimeValidationDisplayText(value As String) As String
        Select Case (If(value, String.Empty)).Trim()
            Case "InternetRequired"
                Return "Internetzeit"
            Case "Unlimited"
                Return "nicht erforderlich"
            Case Else
                Return "Computerzeit"
        End Select
    End Function

    ''' <summary>
    ''' Falls back to the 30-day default when the box is invalid; save and create only call it after
    ''' validation passed.
    ''' </summary>
    Private Function GetSelectedKeepaliveDays() As Integer
        Dim days As Integer
        If TryGetKeepaliveDays(days) Then
            Return days
        End If
        Return KeepaliveDefaultDays
    End Function

    ''' <summary>
    ''' A value below the minimum, such as the stored 0 of a disabled lock, becomes the default 30,
    ''' while values above 365 are clamped to 365.
    ''' </summary>
    Private Sub SetKeepaliveDays(days As Integer)
        If txtKeepaliveDays Is Nothing Then
            Return
        End If

        If days < KeepaliveMinDays Then
            days = KeepaliveDefaultDays
        End If
        days = Math.Max(KeepaliveMinDays, Math.Min(KeepaliveMaxDays, days))
        txtKeepaliveDays.Text = days.ToString()
    End Sub

    ''' <summary>
    ''' Converts a stored UTC value to the local calendar date; Nothing stays Nothing.
    ''' </summary>
    Private Shared Function ToLocalDate(value As Date?) As Date?
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Value.ToLocalTime().Date
    End Function

    ''' <summary>
    ''' The chosen day's local midnight converted to UTC, so validity starts at the beginning of
    ''' that local day.
    ''' </summary>
    Private Shared Function ToUtcDate(value As Date?) As Date?
        If value Is Nothing Then
            Return Nothing
        End If
        Return DateTime.SpecifyKind(value.Value.Date, DateTimeKind.Local).ToUniversalTime()
    End Function

    ''' <summary>
    ''' The last tick of the chosen local day converted to UTC: picking the 15th stores
    ''' 23:59:59.9999999 local on the 15th, and ToLocalDate turns it back into the 15th in the same
    ''' time zone.
    ''' </summary>
    Private Shared Function ToUtcEndOfDay(value As Date?) As Date?
        If value Is Nothing Then
            Return Nothing
        End If
        Return DateTime.SpecifyKind(value.Value.Date.AddDays(1).AddTicks(-1), DateTimeKind.Local).ToUniversalTime()
    End Function

    ''' <summary>
    ''' Values up to 12 characters are returned whole; longer ones keep the first and last six with
    ''' an ellipsis, so "ABCDEFGHIJKLMNOPQRST" becomes "ABCDEF…OPQRST".
    ''' </summary>
    Private Shared Function ShortKey(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If
        If value.Length <= 12 Then
            Return value
        End If
        Return value.Substring(0, 6) & "…" & value.Substring(value.Length - 6)
    End Function

    Private Sub SetStatus(text As String)
        If txtStatus IsNot Nothing Then
            txtStatus.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Hands the buffer to SecureZero only when one was obtained, so the Finally in
    ''' CreateUsbKeyAndProfileSlot can call it even when the copy failed.
    ''' </summary>
    Private Sub SecureZeroSafe(buffer As Byte())
        If buffer IsNot Nothing Then
            HeimdallCrypto.SecureZero(buffer)
        End If
    End Sub

    ''' <summary>
    ''' Wraps a slot for the list template; every property is computed on read from the wrapped
    ''' slot, so values reflect the moment the binding reads them.
    ''' </summary>
    Private Class UsbSlotListItem
        Public Sub New(slot As WPFLernenUI.Heimdall.Models.MasterKeySlot)
            Me.Slot = slot
        End Sub

        Public ReadOnly Property Slot As WPFLernenUI.Heimdall.Models.MasterKeySlot

        ''' <summary>
        ''' Same fallback order as FillEditor: label, display name, fixed default.
        ''' </summary>
        Public ReadOnly Property Title As String
            Get
                If Not String.IsNullOrWhiteSpace(Slot.Label) Then
                    Return Slot.Label
                End If
                If Not String.IsNullOrWhiteSpace(Slot.DisplayName) Then
                    Return Slot.DisplayName
                End If
                Return "USB-Schlüssel"
            End Get
        End Property

        Public ReadOnly Property KeyInfo As String
            Get
                ' Creation time is shown in local time, formatted day.month.year hours:minutes.
                Return "Erstellt: " & Slot.CreatedAtUtc.ToLocalTime().ToString("dd.MM.yyyy HH:mm")
            End Get
        End Property

        ''' <summary>
        ''' One line joined with middle dots: validity, time source, lock setting and last use, with
        ''' "never" when LastSeenUtc is missing.
        ''' </summary>
        Public ReadOnly Property DetailText As String
            Get
                Dim validityText = If(Slot.UnlimitedValidity, "unbegrenzt gültig", "gültig bis " & If(Slot.ValidUntilUtc.HasValue, Slot.ValidUntilUtc.Value.ToLocalTime().ToString("dd.MM.yyyy"), "nicht gesetzt"))
                Dim keepaliveText = If(Slot.InactivityLockEnabled, "Sperre nach " & Slot.MaxInactiveDays.ToString() & " Tagen ohne Nutzung", "Inaktivitätssperre aus")
                Dim lastUseText = If(Slot.LastSeenUtc.HasValue, Slot.LastSeenUtc.Value.ToLocalTime().ToString("dd.MM.yyyy HH:mm"), "noch nie")
                Dim timeSourceText = "Zeitquelle: " & GetTimeValidationDisplayText(Slot.TimeValidationMode)
                Return validityText & " · " & timeSourceText & " · " & keepaliveText & " · Zuletzt verwendet: " & lastUseText
            End Get
        End Property

        ''' <summary>
        ''' Checks in order and returns the first match: revoked, disabled, not yet valid, expired,
        ''' invalid lock settings, locked for inactivity, otherwise active; the same conditions as
        ''' IsSlotEligibleForAutoLogin.
        ''' </summary>
        Public ReadOnly Property StateText As String
            Get
                If Slot.Revoked Then
                    Return "Widerrufen"
                End If
                If Not Slot.Enabled Then
                    Return "Deaktiviert"
                End If

                Dim now = DateTime.UtcNow
                If Slot.ValidFromUtc.HasValue AndAlso now < Slot.ValidFromUtc.Value Then
                    Return "Noch nicht gültig"
                End If
                If Not Slot.UnlimitedValidity AndAlso Slot.ValidUntilUtc.HasValue AndAlso now > Slot.ValidUntilUtc.Value Then
                    Return "Abgelaufen"
                End If
                If Slot.InactivityLockEnabled Then
                    ' An enabled lock without a last-use time or with zero days is shown as an
                    ' invalid lock, not as locked.
                    If Not Slot.LastSeenUtc.HasValue OrElse Slot.MaxInactiveDays <= 0 Then
                        Return "Inaktivitätssperre ungültig"
                    End If

                    If now > Slot.LastSeenUtc.Value.AddDays(Slot.MaxInactiveDays) Then
                        Return "Wegen Nichtbenutzung gesperrt"
                    End If
                End If

                Return "Aktiv"
            End Get
        End Property

        ''' <summary>
        ''' Colour choice depends only on StateText being the active text; every other state shares
        ''' one colour.
        ''' </summary>
        Public ReadOnly Property StateBrush As Brush
            Get
                If StateText = "Aktiv" Then
                    Return New SolidColorBrush(Color.FromRgb(72, 187, 120))
                End If
                Return New SolidColorBrush(Color.FromRgb(248, 113, 113))
            End Get
        End Property

        ''' <summary>
        ''' A new brush is created on each read; background and border follow the same
        ''' active-or-other rule as StateBrush.
        ''' </summary>
        Public ReadOnly Property CardBackground As Brush
            Get
                If StateText = "Aktiv" Then
                    Return New SolidColorBrush(Color.FromArgb(51, 34, 50, 68))
                End If
                Return New SolidColorBrush(Color.FromArgb(51, 127, 29, 29))
            End Get
        End Property

        Public ReadOnly Property CardBorder As Brush
            Get
                If StateText = "Aktiv" Then
                    Return New SolidColorBrush(Color.FromArgb(102, 91, 124, 153))
                End If
                Return New SolidColorBrush(Color.FromArgb(170, 239, 68, 68))
            End Get
        End Property
    End Class
End Class
