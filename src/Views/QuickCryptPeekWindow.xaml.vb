' Code-behind for a small floating window that shows a text near a given screen point, with
' pin-on-top, dragging, closing and copying. The constructor fills the text and pin state, places
' the window at the point once it has loaded, and subscribes to the session-ending event so the
' window closes with the session. OnClosing records whether the window was active, and the Closed
' handler uses that to give focus back to the source window.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Core

Namespace Views
Partial Public Class QuickCryptPeekWindow

    Private ReadOnly _sourceWindow As IntPtr
    Private _returnFocusOnClose As Boolean

    Public Sub New(text As String,
                   topmost As Boolean,
                   point As QuickCryptNative.POINT,
                   sourceWindow As IntPtr)
        InitializeComponent()
        _sourceWindow = sourceWindow
        TextContent.Text = text
        Pin.IsChecked = topmost
        AddHandler SessionManager.SessionEnding, AddressOf SessionEnded
        AddHandler Closed, AddressOf OnClosed
        AddHandler Loaded, Sub() QuickCryptNative.PositionWindow(Me, point)
    End Sub

    Private Sub SessionEnded(reason As SessionEndReason)
        ' Invoke runs Close on the window's own dispatcher thread, whichever thread raises the
        ' event.
        Dispatcher.Invoke(Sub() Close())
    End Sub

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' Read while closing, before the window is gone, so focus is handed back only if this
        ' window actually had it.
        _returnFocusOnClose = IsActive
        MyBase.OnClosing(e)
    End Sub

    ''' <summary>
    ''' Handler of the Closed event: drops the session subscription and, when this window held the
    ''' focus, hands it back to the source window.
    ''' </summary>
    Private Overloads Sub OnClosed(sender As Object, e As EventArgs)
        ' Removing the handler from the shared event keeps the closed window from being referenced
        ' or closed again.
        RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnded
        If _returnFocusOnClose AndAlso _sourceWindow <> IntPtr.Zero Then QuickCryptNative.SetForegroundWindow(_sourceWindow)
    End Sub

    Private Sub DragHeader(sender As Object, e As MouseButtonEventArgs)
        ' ClickCount = 1 leaves double clicks alone, and DragMove must run while the left button
        ' is still held down.
        If e.LeftButton = MouseButtonState.Pressed AndAlso e.ClickCount = 1 Then
            e.Handled = True
            DragMove()
        End If
    End Sub

    Private Sub CloseClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub PinChanged(sender As Object, e As RoutedEventArgs)
        Topmost = Pin.IsChecked.GetValueOrDefault()
    End Sub

    Private Sub CopyClick(sender As Object, e As RoutedEventArgs)
        Try
            QuickCryptClipboardService.SetPrivateText(TextContent.Text)
            CopyStatus.Text = "Text kopiert."
        Catch ex As Exception
            CopyStatus.Text = "Der Text konnte nicht kopiert werden. Die Zwischenablage ist nicht verfügbar."
        End Try
    End Sub

End Class
End Namespace
