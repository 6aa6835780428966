Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media

Namespace Core
''' <summary>
''' The user32 calls of the QuickCrypt hotkey flows: clipboard owner and sequence, focus, simulated
''' keystrokes and window placement.
''' </summary>
Public NotInheritable Class QuickCryptNative
    ''' <summary>
    ''' INPUT_KEYBOARD, KEYEVENTF_KEYUP and VK_CONTROL from the Win32 input API.
    ''' </summary>
    Private Const InputKeyboard As UInteger = 1UI
    Private Const KeyEventKeyUp As UInteger = &H2UI
    Private Const VkControl As UShort = &H11US

    ''' <summary>
    ''' Matches the Win32 POINT layout. GetCursorPos fills it with screen coordinates in device
    ''' pixels.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Field order and types mirror the Win32 GUITHREADINFO. GetGUIThreadInfo fails unless cbSize
    ''' holds the marshalled size, which FocusWindow sets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure GUITHREADINFO
        Public cbSize As Integer
        Public flags As Integer
        Public hwndActive As IntPtr
        Public hwndFocus As IntPtr
        Public hwndCapture As IntPtr
        Public hwndMenuOwner As IntPtr
        Public hwndMoveSize As IntPtr
        Public hwndCaret As IntPtr
        Public rcCaret As RECT
    End Structure

    ''' <summary>
    ''' Declared only so InputUnion reaches the size of the largest INPUT member. No code here fills
    ''' it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MOUSEINPUT
        Public dx As Integer
        Public dy As Integer
        Public mouseData As UInteger
        Public dwFlags As UInteger
        Public time As UInteger
        Public dwExtraInfo As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure KEYBDINPUT
        Public wVk As UShort
        Public wScan As UShort
        Public dwFlags As UInteger
        Public time As UInteger
        Public dwExtraInfo As IntPtr
    End Structure

    ''' <summary>
    ''' The union is as large as its largest member (MOUSEINPUT), which SendInput expects in cbSize.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Structure InputUnion
        <FieldOffset(0)> Public mi As MOUSEINPUT
        <FieldOffset(0)> Public ki As KEYBDINPUT
    End Structure

    ''' <summary>
    ''' As a worked size, on 64-bit MOUSEINPUT takes 32 bytes because its IntPtr forces 8-byte
    ''' alignment. The union then follows the 4-byte type after 4 bytes of padding, giving 40. On
    ''' 32-bit the total is 4 + 24 = 28.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeInput
        Public type As UInteger
        Public u As InputUnion
    End Structure

    <DllImport("user32.dll")>
    Public Shared Function GetClipboardSequenceNumber() As UInteger
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetClipboardOwner() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetForegroundWindow(hwnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetCursorPos(ByRef point As POINT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetAsyncKeyState(virtualKey As Integer) As Short
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(hwnd As IntPtr, ByRef processId As UInteger) As UInteger
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetGUIThreadInfo(threadId As UInteger, ByRef info As GUITHREADINFO) As Boolean
    End Function

    ''' <summary>
    ''' SetLastError lets Send read the Win32 error when fewer events were inserted.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SendInput(count As UInteger, inputs As NativeInput(), size As Integer) As UInteger
    End Function

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function WindowProcessId(hwnd As IntPtr) As UInteger
        ' A zero handle, as GetClipboardOwner returns when the clipboard has no owner, gives
        ' process id 0, which TryReadCopiedText treats as a failed read.
        If hwnd = IntPtr.Zero Then Return 0UI
        Dim processId As UInteger
        GetWindowThreadProcessId(hwnd, processId)
        Return processId
    End Function

    ''' <summary>
    ''' The control that has the keyboard focus in the thread of the given window, or zero.
    ''' </summary>
    Public Shared Function FocusWindow(foreground As IntPtr) As IntPtr
        If foreground = IntPtr.Zero Then Return IntPtr.Zero
        Dim processId As UInteger
        ' GetWindowThreadProcessId returns the thread id and also fills the process id, which is
        ' not needed here.
        Dim threadId = GetWindowThreadProcessId(foreground, processId)
        If threadId = 0UI Then Return IntPtr.Zero
        Dim info As New GUITHREADINFO With {.cbSize = Marshal.SizeOf(GetType(GUITHREADINFO))}
        If Not GetGUIThreadInfo(threadId, info) Then Return IntPtr.Zero
        ' Zero as well when that thread has no focused control.
        Return info.hwndFocus
    End Function

    ''' <summary>
    ''' Sends Ctrl+key (Ctrl down, key down, key up, Ctrl up) to the foreground window.
    ''' </summary>
    Public Shared Sub ControlKey(virtualKey As Integer)
        ' Ctrl goes down first and comes up last, so the target sees the key while Ctrl is held.
        ' For example, &H43 sends Ctrl+C.
        Send({KeyInput(VkControl, False), KeyInput(CUShort(virtualKey), False), KeyInput(CUShort(virtualKey), True), KeyInput(VkControl, True)})
    End Sub

    Public Shared Sub PressKey(virtualKey As Integer)
        ' One press and release without any modifier.
        Send({KeyInput(CUShort(virtualKey), False), KeyInput(CUShort(virtualKey), True)})
    End Sub

    Private Shared Function KeyInput(virtualKey As UShort, keyUp As Boolean) As NativeInput
        ' wScan, time and dwExtraInfo stay zero. With time zero, the system supplies the
        ' timestamp.
        Dim result As New NativeInput With {.type = InputKeyboard}
        result.u.ki.wVk = virtualKey
        result.u.ki.dwFlags = If(keyUp, KeyEventKeyUp, 0UI)
        Return result
    End Function

    Private Shared Sub Send(inputs As NativeInput())
        ' Windows blocks input into windows of higher integrity (UIPI); fewer sent events mean the
        ' keystroke did not arrive.
        If SendInput(CUInt(inputs.Length), inputs, Marshal.SizeOf(GetType(NativeInput))) <> CUInt(inputs.Length) Then
            ' All events go out in one SendInput call, so they are inserted as one sequence
            ' without other input in between.
            Throw New InvalidOperationException("Die Tastatureingabe konnte nicht an die Anwendung gesendet werden (Windows-Fehler " & Marshal.GetLastWin32Error().ToString() & ").")
        End If
    End Sub

    ''' <summary>
    ''' Places the window at a screen point given in device pixels, kept inside the work area.
    ''' </summary>
    Public Shared Sub PositionWindow(window As Window, point As POINT)
        Dim source = PresentationSource.FromVisual(window)
        ' Without a PresentationSource, device pixels are taken as DIPs. Otherwise
        ' TransformFromDevice scales them; at 150% scaling, for example, (1500, 900) becomes
        ' (1000, 600).
        Dim fromDevice = If(source?.CompositionTarget Is Nothing, Matrix.Identity, source.CompositionTarget.TransformFromDevice)
        Dim position = fromDevice.Transform(New System.Windows.Point(point.X, point.Y))
        ' The work area of the primary monitor in DIPs, excluding the taskbar.
        Dim area = SystemParameters.WorkArea
        ' Min keeps the right edge inside and Max the left edge; Max wins when the window is wider
        ' than the area. ActualWidth and ActualHeight are zero before layout, and then only the
        ' top-left corner is kept inside.
        window.Left = Math.Max(area.Left, Math.Min(position.X, area.Right - window.ActualWidth))
        window.Top = Math.Max(area.Top, Math.Min(position.Y, area.Bottom - window.ActualHeight))
    End Sub
End Class
End Namespace
