' Provides the quick-access settings page: it loads the stored profile into the controls, captures
' two keyboard shortcuts (one for converting, one for reading), and writes everything back on
' save. The private fields hold the captured shortcuts between loading, capturing, resetting and
' saving; only SaveClick persists them. On save, the shortcuts are validated and applied to the
' running hotkey service before the profile is written, and the service is reloaded if writing
' fails. The help buttons open a slider and get focus back when it closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Views
Partial Public Class QuickCryptSettingsView
    Inherits UserControl

    ''' <summary>
    ''' Pending shortcut values that are shown and edited here but persisted only by SaveClick.
    ''' Modifiers use the bit flags built in CaptureHotkey (Alt 1, Control 2, Shift 4), so 6 means
    ''' Control+Shift. The initial values match those restored by ResetHotkey and ResetReadHotkey.
    ''' </summary>
    Private _modifiers As Integer = 6
    Private _virtualKey As Integer = 85
    Private _readModifiers As Integer = 6
    Private _readVirtualKey As Integer = 73
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Merkt sich den ausloesenden Button und oeffnet den Hilfe-Slider mit der angegebenen Hilfedatei.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        ' TryCast yields Nothing for a non-Button sender, in which case the Closed handler does
        ' not move focus.
        _lastHelpButton = TryCast(sender, Button)
        QuickCryptSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub HotkeysHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickCrypt/SchnellzugriffUndHotkeys.json")
    End Sub

    Private Sub KeySelectionHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickCrypt/QuickKeyAuswahl.json")
    End Sub

    Private Sub ClipboardPeekHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickCrypt/TextuebernahmeUndLesefenster.json")
    End Sub

    Private Sub SecurityHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/QuickCrypt/PasswortUndSchluesselpruefung.json")
    End Sub

    Private Sub QuickCryptSettingsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then _lastHelpButton.Focus()
    End Sub

    Public Sub New()
        InitializeComponent()
        UpdateFooterVersion()
        ' Loading waits for Loaded and runs again whenever WPF raises Loaded, so the controls
        ' reflect the stored profile each time the view is shown.
        AddHandler Loaded, AddressOf LoadSettings
    End Sub

    Private Sub LoadSettings(sender As Object, e As RoutedEventArgs)
        Try
            ' The snapshot is disposed when the block ends, so everything needed is copied into
            ' the controls and fields first.
            Using snapshot = Core.QuickCryptProfileService.ReadSnapshot()
                Dim settings = snapshot.Data.Settings
                Keys.ItemsSource = snapshot.Data.Keys.Select(Function(k) New QuickCryptKeyInfo With {.KeyId = k.KeyId, .DisplayName = k.DisplayName}).ToList()
                ' If no key matches DefaultKeyId, nothing is selected, and a later save stores an
                ' empty DefaultKeyId.
                Keys.SelectedItem = Keys.Items.Cast(Of QuickCryptKeyInfo)().FirstOrDefault(Function(k) k.KeyId = settings.DefaultKeyId)
                HotkeyEnabled.IsChecked = settings.HotkeyEnabled
                _modifiers = settings.HotkeyModifiers
                _virtualKey = settings.HotkeyVirtualKey
                _readModifiers = settings.ReadHotkeyModifiers
                _readVirtualKey = settings.ReadHotkeyVirtualKey
                UseLastKey.IsChecked = settings.UseLastKey
                ShowKeySelection.IsChecked = settings.ShowKeySelection
                RestoreClipboard.IsChecked = settings.RestoreClipboard
                PeekTopmost.IsChecked = settings.PeekTopmost
                TryOtherKeys.IsChecked = settings.TryOtherKeys
                ' Only the two exact memory values map to levels 2 and 1; any other stored value
                ' shows as level 0, and saving then writes the level 0 values back.
                SecurityLevel.SelectedIndex = If(settings.ManualMemoryKiB = 524288, 2, If(settings.ManualMemoryKiB = 393216, 1, 0))
                UpdateHotkeyText()
            End Using
        Catch ex As Exception
            ' Load failures leave the controls at their defaults and only report the message.
            Status.Text = ex.Message
        End Try
    End Sub

    Private Sub UpdateHotkeyText()
        Hotkey.Text = Core.QuickCryptHotkeyService.FormatHotkey(_modifiers, _virtualKey)
        ReadHotkey.Text = Core.QuickCryptHotkeyService.FormatHotkey(_readModifiers, _readVirtualKey)
    End Sub

    Private Sub CaptureHotkey(sender As Object, e As KeyEventArgs)
        e.Handled = True
        ' While Alt is held, WPF reports Key.System and puts the real key in SystemKey.
        Dim pressedKey = If(e.Key = Key.System, e.SystemKey, e.Key)
        ' Pressing a modifier on its own is ignored, so the user can hold modifiers while the
        ' capture waits for the main key.
        If pressedKey = Key.LWin OrElse pressedKey = Key.RWin OrElse pressedKey = Key.LeftCtrl OrElse pressedKey = Key.RightCtrl OrElse pressedKey = Key.LeftAlt OrElse pressedKey = Key.RightAlt OrElse pressedKey = Key.LeftShift OrElse pressedKey = Key.RightShift Then Return
        Dim modifier = Keyboard.Modifiers
        ' A shortcut must include Ctrl or Alt. Any combination with the Windows key, and F12 with
        ' any modifiers, is rejected without changing the stored values.
        If (modifier And (ModifierKeys.Control Or ModifierKeys.Alt)) = ModifierKeys.None OrElse (modifier And ModifierKeys.Windows) <> 0 OrElse pressedKey = Key.F12 Then
            Status.Text = "Bitte Strg oder Alt mit einer weiteren Taste verwenden. Windows-Taste und F12 sind ausgeschlossen."
            Return
        End If
        ' Example: Ctrl+Shift gives 0 Or 2 Or 4 = 6, and Alt alone gives 1.
        Dim nextModifiers = (If((modifier And ModifierKeys.Alt) <> 0, 1, 0)) Or (If((modifier And ModifierKeys.Control) <> 0, 2, 0)) Or (If((modifier And ModifierKeys.Shift) <> 0, 4, 0))
        ' The sender decides which shortcut is set; any sender other than ReadHotkey updates the
        ' convert shortcut.
        If sender Is ReadHotkey Then
            _readModifiers = nextModifiers
            _readVirtualKey = KeyInterop.VirtualKeyFromKey(pressedKey)
        Else
            _modifiers = nextModifiers
            _virtualKey = KeyInterop.VirtualKeyFromKey(pressedKey)
        End If
        UpdateHotkeyText()
        Status.Text = "Tastenkombination erfasst. Zum Übernehmen speichern."
    End Sub

    ''' <summary>
    ''' Resetting only changes the pending values and display; nothing is applied until saved.
    ''' </summary>
    Private Sub ResetHotkey(sender As Object, e As RoutedEventArgs)
        _modifiers = 6
        _virtualKey = 85
        UpdateHotkeyText()
    End Sub

    Private Sub ResetReadHotkey(sender As Object, e As RoutedEventArgs)
        _readModifiers = 6
        _readVirtualKey = 73
        UpdateHotkeyText()
    End Sub

    ''' <summary>
    ''' Order matters: validate both shortcuts, refuse identical ones, register them with the
    ''' running service, then persist. A failure at any step lands in the outer Catch and is shown
    ''' in Status.
    ''' </summary>
    Private Sub SaveClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim selectedKey = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
            Dim settings As New QuickCryptSettingsPayload With {
            .HotkeyEnabled = HotkeyEnabled.IsChecked.GetValueOrDefault(),
            .HotkeyModifiers = _modifiers,
            .HotkeyVirtualKey = _virtualKey,
            .ReadHotkeyModifiers = _readModifiers,
            .ReadHotkeyVirtualKey = _readVirtualKey,
            .DefaultKeyId = If(selectedKey Is Nothing, "", selectedKey.KeyId),
            .UseLastKey = UseLastKey.IsChecked.GetValueOrDefault(),
            .ShowKeySelection = ShowKeySelection.IsChecked.GetValueOrDefault(),
            .RestoreClipboard = RestoreClipboard.IsChecked.GetValueOrDefault(),
            .PeekTopmost = PeekTopmost.IsChecked.GetValueOrDefault(),
            .TryOtherKeys = TryOtherKeys.IsChecked.GetValueOrDefault(),
            .ManualMemoryKiB = If(SecurityLevel.SelectedIndex = 2, 524288, If(SecurityLevel.SelectedIndex = 1, 393216, 262144)),
            .ManualIterations = If(SecurityLevel.SelectedIndex = 2, 6, 4)
        }
            Core.QuickCryptHotkeyService.ValidateHotkey(settings.HotkeyModifiers, settings.HotkeyVirtualKey)
            Core.QuickCryptHotkeyService.ValidateHotkey(settings.ReadHotkeyModifiers, settings.ReadHotkeyVirtualKey)
            ' The two shortcuts must differ in modifiers or key; the same key with a different
            ' modifier set is allowed.
            If settings.HotkeyModifiers = settings.ReadHotkeyModifiers AndAlso settings.HotkeyVirtualKey = settings.ReadHotkeyVirtualKey Then
                Throw New InvalidOperationException("Umwandeln und Lesen benötigen unterschiedliche Tastenkombinationen.")
            End If

            Dim hotkeyService = Core.QuickCryptHotkeyService.Current
            If settings.HotkeyEnabled Then
                If hotkeyService Is Nothing Then Throw New InvalidOperationException("Der Schnellzugriff ist noch nicht bereit.")
                ' If registration fails, the exception is thrown before Mutate runs, so the
                ' profile stays unchanged.
                If Not hotkeyService.TryApply(settings.HotkeyModifiers, settings.HotkeyVirtualKey, settings.ReadHotkeyModifiers, settings.ReadHotkeyVirtualKey) Then
                    Throw New InvalidOperationException("Eine Tastenkombination wird bereits verwendet. Bitte eine andere wählen.")
                End If
            End If

            Try
                ' The whole settings object is replaced, so the three values this page has no
                ' controls for are copied from the stored data first to keep them.
                Core.QuickCryptProfileService.Mutate(Sub(d)
                                                         settings.LastUsedKeyId = d.Settings.LastUsedKeyId
                                                         settings.PreferSelection = d.Settings.PreferSelection
                                                         settings.UseWholeField = d.Settings.UseWholeField
                                                         d.Settings = settings
                                                     End Sub)
            Catch
                ' The shortcuts were already applied by TryApply but the profile was not written,
                ' so the service is reloaded before the error is rethrown to the outer handler.
                If hotkeyService IsNot Nothing Then hotkeyService.Reload()
                Throw
            End Try
            ' With quick access switched off, Reload drops the registered hotkeys.
            If Not settings.HotkeyEnabled AndAlso hotkeyService IsNot Nothing Then hotkeyService.Reload()
            ' With no hotkey service, only the saved message is shown.
            Status.Text = "Einstellungen gespeichert. " & (If(hotkeyService Is Nothing, "", hotkeyService.StatusText))
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    Private Sub UpdateFooterVersion()
        ' FindName returns Nothing when the template has no element of that name, and the footer
        ' is then left untouched.
        Dim versionText = TryCast(FindName("txtFooterVersion"), TextBlock)
        If versionText IsNot Nothing Then
            Dim currentAssembly = System.Reflection.Assembly.GetEntryAssembly()
            ' GetEntryAssembly can be Nothing, so the assembly running this code supplies the
            ' version instead.
            If currentAssembly Is Nothing Then currentAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim version = currentAssembly.GetName().Version
            versionText.Text = If(version Is Nothing, "Heimdall", "Heimdall V" & FormatDisplayVersion(version))
        End If
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty
        Dim result = version.Major.ToString() & "." & version.Minor.ToString()
        If version.Build > 0 OrElse version.Revision > 0 Then
            result &= "." & Math.Max(0, version.Build).ToString()
        End If
        If version.Revision > 0 Then
            result &= "." & version.Revision.ToString()
        End If
        Return result
    End Function
End Class
End Namespace
