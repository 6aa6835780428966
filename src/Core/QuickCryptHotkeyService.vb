Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Views

Namespace Core
''' <summary>
''' Registers the two global QuickCrypt hotkeys on the main window and runs their flows: convert
''' (encrypt or decrypt the focused field of another application in place) and read (decrypt the
''' selected text into the peek window). Registration follows the session and the profile's
''' QuickCrypt settings.
''' </summary>
Public NotInheritable Class QuickCryptHotkeyService
    Implements IDisposable

    ''' <summary>
    ''' WM_HOTKEY. Its wParam carries the id that was passed to RegisterHotKey, which is how WndProc
    ''' tells the two combinations apart.
    ''' </summary>
    Private Const WmHotkey As Integer = &H312
    ''' <summary>
    ''' Both ids lie in the 0x0000 to 0xBFFF range that RegisterHotKey allows for application
    ''' hotkeys. Because they differ, both combinations can stay registered on the one window at the
    ''' same time.
    ''' </summary>
    Private Const ConvertHotkeyId As Integer = &HB001
    Private Const ReadHotkeyId As Integer = &HB002
    ''' <summary>
    ''' MOD_NOREPEAT: holding the keys down raises the hotkey once.
    ''' </summary>
    Private Const ModNoRepeat As UInteger = &H4000UI
    Private Const HotkeyMessage As String = "Bitte Strg oder Alt mit einer weiteren Taste verwenden. Windows-Taste und F12 sind ausgeschlossen."

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(hwnd As IntPtr, id As Integer, modifiers As UInteger, virtualKey As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function UnregisterHotKey(hwnd As IntPtr, id As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The constructor points this at the newest instance. Dispose clears it only while it still
    ''' points at that instance, so disposing an older instance never clears a newer one.
    ''' </summary>
    Public Shared Property Current As QuickCryptHotkeyService

    Private ReadOnly _owner As Window
    Private ReadOnly _handle As IntPtr
    Private ReadOnly _source As HwndSource
    ''' <summary>
    ''' True only after Register has placed both ids. The four fields below hold that registration's
    ''' combinations, and TryApply restores them when a new pair fails.
    ''' </summary>
    Private _registered As Boolean
    Private _modifiers As Integer
    Private _virtualKey As Integer
    Private _readModifiers As Integer
    Private _readVirtualKey As Integer
    ''' <summary>
    ''' Blocks a second flow while one is still awaiting. It is set and cleared on the window's
    ''' thread.
    ''' </summary>
    Private _busy As Boolean
    Private _disposed As Boolean

    ''' <summary>
    ''' Register, Unregister and Reload write it through its backing field _StatusText, since the
    ''' property itself is read-only.
    ''' </summary>
    Public ReadOnly Property StatusText As String = "Schnellzugriff ist inaktiv."

    Public Sub New(owner As Window)
        _owner = owner
        ' EnsureHandle creates the native window if it does not exist yet, so hotkeys can be
        ' registered before the window is shown.
        _handle = New WindowInteropHelper(owner).EnsureHandle()
        _source = HwndSource.FromHwnd(_handle)
        _source.AddHook(AddressOf WndProc)
        AddHandler SessionManager.SessionStarted, AddressOf SessionStarted
        AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
        Current = Me
        ' Registers at once if a session already exists. Later logins reach Reload through
        ' SessionStarted.
        Reload()
    End Sub

    Public Shared Function FormatHotkey(modifiers As Integer, virtualKey As Integer) As String
        Dim parts As New List(Of String)()
        ' The modifier bits follow the RegisterHotKey flags: 1 Alt, 2 Ctrl, 4 Shift. For example,
        ' modifiers 3 with virtualKey &H4B give "Strg+Alt+K", with Ctrl listed first whatever the
        ' bit order.
        If (modifiers And 2) <> 0 Then parts.Add("Strg")
        If (modifiers And 1) <> 0 Then parts.Add("Alt")
        If (modifiers And 4) <> 0 Then parts.Add("Umschalt")
        ' Virtual key codes for digits and letters equal their ASCII codes, so ChrW yields the
        ' character directly.
        If (virtualKey >= &H30 AndAlso virtualKey <= &H39) OrElse (virtualKey >= &H41 AndAlso virtualKey <= &H5A) Then
            parts.Add(ChrW(virtualKey).ToString())
        ElseIf virtualKey >= &H70 AndAlso virtualKey <= &H87 Then
            ' F1 to F24 are &H70 to &H87. For example, &H71 minus &H6F gives "F2".
            parts.Add("F" & (virtualKey - &H6F).ToString())
        Else
            ' Any other key is named by its WPF Key enumeration value.
            parts.Add(KeyInterop.KeyFromVirtualKey(virtualKey).ToString())
        End If
        Return String.Join("+", parts)
    End Function

    ''' <summary>
    ''' The rules of the settings view's key capture: Ctrl or Alt required, no Windows key, no F12,
    ''' no modifier on its own.
    ''' </summary>
    Public Shared Sub ValidateHotkey(modifiers As Integer, virtualKey As Integer)
        ' Shift, Ctrl and Alt in their generic and left/right forms, plus both Windows keys. None
        ' of them may serve as the main key.
        Dim modifierKeys = {&H10, &H11, &H12, &H5B, &H5C, &HA0, &HA1, &HA2, &HA3, &HA4, &HA5}
        ' Modifiers must include Alt (1) or Ctrl (2) and must not include the Windows flag 8. For
        ' example, Shift (4) alone fails, as does Ctrl with &H7B (F12) or any key outside 1 to
        ' 254.
        If (modifiers And (1 Or 2)) = 0 OrElse (modifiers And 8) <> 0 OrElse
           virtualKey <= 0 OrElse virtualKey > 254 OrElse virtualKey = &H7B OrElse modifierKeys.Contains(virtualKey) Then
            Throw New ArgumentException(HotkeyMessage)
        End If
    End Sub

    ''' <summary>
    ''' Registers both combinations. On failure the previous registration is restored.
    ''' </summary>
    Public Function TryApply(modifiers As Integer, virtualKey As Integer, readModifiers As Integer, readVirtualKey As Integer) As Boolean
        ' The old combinations are captured before Unregister, which clears _registered but leaves
        ' the four fields as they are.
        Dim wasRegistered = _registered
        Dim previous = {_modifiers, _virtualKey, _readModifiers, _readVirtualKey}
        Unregister()
        ' Register undoes its own partial registration, so reaching the next line means nothing is
        ' registered.
        If Register(modifiers, virtualKey, readModifiers, readVirtualKey) Then Return True
        ' The outcome of the restore is ignored, and False is returned whether or not it worked.
        If wasRegistered Then Register(previous(0), previous(1), previous(2), previous(3))
        Return False
    End Function

    ''' <summary>
    ''' Registers what the profile's settings ask for, or nothing without a session or with quick
    ''' access switched off.
    ''' </summary>
    Public Sub Reload()
        ' After Dispose, nothing is registered again.
        If _disposed Then Return
        ' Unregistering first means that a switched-off setting, a missing session or any failure
        ' below leaves no hotkey active.
        Unregister()
        If Not SessionManager.IsLoggedIn Then
            _StatusText = "Schnellzugriff ist ohne angemeldetes Profil inaktiv."
            Return
        End If
        Try
            Dim settings As QuickCryptSettingsPayload
            ' The snapshot is disposed as soon as the settings are taken, so its key bytes are
            ' zeroed before registration. Only the settings object is used afterwards.
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                settings = snapshot.Data.Settings
            End Using
            If Not settings.HotkeyEnabled Then
                _StatusText = "Schnellzugriff ist ausgeschaltet."
            ElseIf Not Register(settings.HotkeyModifiers, settings.HotkeyVirtualKey, settings.ReadHotkeyModifiers, settings.ReadHotkeyVirtualKey) Then
                _StatusText = "Eine Tastenkombination des Schnellzugriffs wird bereits von einer anderen Anwendung verwendet."
            End If
        Catch ex As Exception
            ' Failures from ReadSnapshot, such as an unreadable profile file, end up in StatusText
            ' instead of propagating to the caller.
            _StatusText = "Schnellzugriff konnte nicht geladen werden: " & ex.Message
        End Try
    End Sub

    Private Function Register(modifiers As Integer, virtualKey As Integer, readModifiers As Integer, readVirtualKey As Integer) As Boolean
        ' ModNoRepeat is added only here, so the stored modifier values never carry it.
        If Not RegisterHotKey(_handle, ConvertHotkeyId, CUInt(modifiers) Or ModNoRepeat, CUInt(virtualKey)) Then Return False
        ' If the read combination fails, the convert combination is removed again, so both are
        ' registered or neither. The fields then keep their previous values.
        If Not RegisterHotKey(_handle, ReadHotkeyId, CUInt(readModifiers) Or ModNoRepeat, CUInt(readVirtualKey)) Then
            UnregisterHotKey(_handle, ConvertHotkeyId)
            Return False
        End If
        _registered = True
        _modifiers = modifiers
        _virtualKey = virtualKey
        _readModifiers = readModifiers
        _readVirtualKey = readVirtualKey
        _StatusText = "Schnellzugriff aktiv: " & FormatHotkey(modifiers, virtualKey) & " wandelt um, " & FormatHotkey(readModifiers, readVirtualKey) & " liest."
        Return True
    End Function

    Private Sub Unregister()
        If Not _registered Then Return
        UnregisterHotKey(_handle, ConvertHotkeyId)
        UnregisterHotKey(_handle, ReadHotkeyId)
        _registered = False
        _StatusText = "Schnellzugriff ist inaktiv."
    End Sub

    Private Sub SessionStarted()
        ' Invoke runs Reload synchronously on the window's thread. RegisterHotKey cannot associate
        ' a hotkey with a window created by another thread.
        _owner.Dispatcher.Invoke(AddressOf Reload)
    End Sub

    Private Sub SessionEnding(reason As SessionEndReason)
        ' Because Invoke is synchronous, the hotkeys are gone before this handler returns.
        _owner.Dispatcher.Invoke(AddressOf Unregister)
    End Sub

    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' Hotkey messages with other ids are left unhandled.
        If msg = WmHotkey AndAlso (wParam.ToInt32() = ConvertHotkeyId OrElse wParam.ToInt32() = ReadHotkeyId) Then
            handled = True
            ' The foreground window is taken at message time, before any prompt can move the
            ' focus.
            RunHotkey(wParam.ToInt32() = ReadHotkeyId, QuickCryptNative.GetForegroundWindow())
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' One flow at a time; a hotkey pressed meanwhile is ignored. Every failure ends in a notice
    ''' next to the mouse pointer.
    ''' </summary>
    Private Async Sub RunHotkey(readMode As Boolean, foreground As IntPtr)
        If _busy OrElse _disposed Then Return
        ' Set before the first Await, so a hotkey arriving while this flow waits returns at the
        ' check above.
        _busy = True
        Dim point As QuickCryptNative.POINT
        ' The pointer position is taken once and places every prompt, peek window and notice of
        ' this flow.
        QuickCryptNative.GetCursorPos(point)
        Dim target As QuickCryptTextTarget = Nothing
        Try
            If QuickCryptProfileService.IsCriticalOperationActive() Then Throw New InvalidOperationException("Bitte den laufenden Vorgang abschließen lassen.")
            ' The stamp is checked again after the waits and prompts. A result is dropped once the
            ' stamp no longer holds.
            Dim stamp As New QuickCryptSessionStamp()
            If Not stamp.IsCurrent() Then Throw New InvalidOperationException("Bitte ein Profil anmelden, um den Schnellzugriff zu verwenden.")
            Await WaitForKeysReleasedAsync()
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                Dim data = snapshot.Data
                target = Await QuickCryptTextTarget.CaptureAsync(data.Settings, stamp, readMode, foreground)
                Dim text = target.Text
                If readMode Then
                    If Not QuickCryptCryptoService.LooksEncrypted(text) Then Throw New InvalidOperationException("Der markierte Text ist keine verschlüsselte QuickCrypt-Nachricht (HQC1).")
                    Dim plain = Await DecryptAsync(text, data, point)
                    ' Nothing here means the password prompt was cancelled. That case, like a
                    ' lapsed stamp, ends the flow without a notice, while Finally still disposes
                    ' the target and clears _busy.
                    If plain Is Nothing OrElse Not stamp.IsCurrent() Then Return
                    Dim peek As New QuickCryptPeekWindow(plain, data.Settings.PeekTopmost, point, foreground)
                    peek.Show()
                    peek.Activate()
                    Return
                End If
                Dim result As String
                Dim usedKeyId As String = Nothing
                ' Text that already looks like an HQC1 message is decrypted and anything else is
                ' encrypted, so one hotkey toggles a field both ways.
                If QuickCryptCryptoService.LooksEncrypted(text) Then
                    result = Await DecryptAsync(text, data, point)
                Else
                    Dim key = ChooseKey(data, point)
                    If key Is Nothing Then Return
                    ' The key id is set only on the encryption path, so decrypting never changes
                    ' the last-used key.
                    usedKeyId = key.KeyId
                    result = Await QuickCryptCryptoService.EncryptAsync(text, key, Nothing, data.Settings, "HQC1:")
                End If
                If result Is Nothing Then Return
                ' A prompt took the focus; the field gets it back before the paste checks it.
                If QuickCryptNative.GetForegroundWindow() <> target.Foreground Then
                    QuickCryptNative.SetForegroundWindow(target.Foreground)
                    ' The 150 ms give the target window time to take the focus back before
                    ' ReplaceAsync runs.
                    Await Task.Delay(150)
                End If
                Await target.ReplaceAsync(result, stamp)
                ' RememberKey goes through Mutate, which throws during a critical operation.
                ' Checking here skips the update instead of turning a finished replacement into an
                ' error notice.
                If usedKeyId IsNot Nothing AndAlso stamp.IsCurrent() AndAlso Not QuickCryptProfileService.IsCriticalOperationActive() Then
                    QuickCryptProfileService.RememberKey(usedKeyId)
                End If
            End Using
        Catch ex As Exception
            ' Every exception from the prompts, the capture and the paste is shown here. None may
            ' escape, since an Async Sub has no task to carry it.
            ShowNotice(QuickCryptCryptoService.FriendlyError(ex), point, foreground)
        Finally
            Try
                ' Disposing the target can fail on its own. That failure gets a separate notice
                ' and cannot keep _busy set.
                target?.Dispose()
            Catch ex As Exception
                ShowNotice(ex.Message, point, foreground)
            End Try
            _busy = False
        End Try
    End Sub

    ''' <summary>
    ''' The simulated Ctrl+A/C/V would combine with Shift or Alt still held from the hotkey.
    ''' </summary>
    Private Shared Async Function WaitForKeysReleasedAsync() As Task
        ' Shift, Ctrl, Alt and both Windows keys. The high bit &H8000 of GetAsyncKeyState is set
        ' while a key is down.
        Dim keys = {&H10, &H11, &H12, &H5B, &H5C}
        ' Up to 100 checks 20 ms apart, so the user has about two seconds to release the keys
        ' before the flow gives up.
        For attempt = 1 To 100
            If keys.All(Function(k) (QuickCryptNative.GetAsyncKeyState(k) And &H8000S) = 0) Then Return
            Await Task.Delay(20)
        Next
        Throw New InvalidOperationException("Bitte die Tasten des Schnellzugriffs loslassen und erneut versuchen.")
    End Function

    ''' <summary>
    ''' The preferred key (default or last used); without one the selection is asked for when the
    ''' settings say so. Nothing when the prompt is cancelled.
    ''' </summary>
    Private Function ChooseKey(data As QuickCryptProfilePayload, point As QuickCryptNative.POINT) As QuickCryptKeyPayload
        If data.Keys.Count = 0 Then Throw New InvalidOperationException("Im Profil ist noch kein QuickKey gespeichert. Bitte zuerst einen QuickKey erstellen oder importieren.")
        ' A preferred id that matches a stored key, ignoring case, is used without asking.
        Dim preferredId = QuickCryptCryptoService.GetPreferredKeyId(data)
        Dim key = data.Keys.FirstOrDefault(Function(k) String.Equals(k.KeyId, preferredId, StringComparison.OrdinalIgnoreCase))
        If key IsNot Nothing Then Return key
        If Not data.Settings.ShowKeySelection Then Throw New InvalidOperationException("Bitte in den QuickCrypt-Einstellungen einen Standard-QuickKey wählen oder die QuickKey-Abfrage einschalten.")
        Dim items = data.Keys.Select(Function(k) New QuickCryptKeyInfo With {.KeyId = k.KeyId, .DisplayName = k.DisplayName}).ToList()
        Dim prompt As New QuickCryptPromptWindow(False, items, preferredId, point)
        ' ShowDialog returns a nullable Boolean, so closing the window without a result counts as
        ' a cancel.
        If Not prompt.ShowDialog().GetValueOrDefault() Then Return Nothing
        Return data.Keys.FirstOrDefault(Function(k) k.KeyId = prompt.KeyIdResult)
    End Function

    ''' <summary>
    ''' Decrypts with the stored keys, asking for the password when they cannot open the text.
    ''' Nothing when the prompt is cancelled.
    ''' </summary>
    Private Shared Async Function DecryptAsync(text As String, data As QuickCryptProfilePayload, point As QuickCryptNative.POINT) As Task(Of String)
        ' Parse runs first, so malformed text fails here, and the packet's mode decides the
        ' fallback below.
        Dim packet = QuickCryptCryptoService.Parse(text, "HQC1:")
        ' When the stored keys should suffice, they are tried first. An exception for any mode
        ' other than 2 goes on to the caller's notice.
        If Not QuickCryptCryptoService.RequiresPassword(packet, data) Then
            Try
                Return Await QuickCryptCryptoService.DecryptAsync(text, data, Nothing, "HQC1:")
            Catch ex As Exception When packet.Mode = 2
                ' A password-made text that the stored keys cannot open: the password is asked for.
            End Try
        End If
        Dim prompt As New QuickCryptPromptWindow(True, Nothing, Nothing, point)
        If Not prompt.ShowDialog().GetValueOrDefault() Then Return Nothing
        Dim password As String = prompt.PasswordResult
        ' The prompt's copy of the password is cleared, so only this local holds it during
        ' decryption.
        prompt.PasswordResult = Nothing
        Return Await QuickCryptCryptoService.DecryptAsync(text, data, password, "HQC1:")
    End Function

    Private Shared Sub ShowNotice(message As String, point As QuickCryptNative.POINT, sourceWindow As IntPtr)
        Try
            ' A notice that cannot be shown is dropped. ShowNotice runs inside RunHotkey's Catch
            ' and Finally, where a new exception would escape the Async Sub.
            Call New QuickCryptPromptWindow(message, point, sourceWindow).Show()
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' Unregister runs before _disposed is set. The flag then makes Reload and RunHotkey return
        ' at once.
        Unregister()
        _disposed = True
        _source?.RemoveHook(AddressOf WndProc)
        RemoveHandler SessionManager.SessionStarted, AddressOf SessionStarted
        RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnding
        If Current Is Me Then Current = Nothing
    End Sub
End Class
End Namespace
