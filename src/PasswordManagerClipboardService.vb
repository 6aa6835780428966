' Copies text to the clipboard and can clear it later, but only while the clipboard still holds
' that same text. CopyText stores a SHA-256 hash of the text and starts one shared timer. When the
' timer ticks, the current clipboard text is hashed and compared with the stored hash, and the
' clipboard is cleared on a match. A new copy or CancelPendingClear stops the timer and drops the
' hash, so only the latest copy is ever tracked.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows

Public NotInheritable Class PasswordManagerClipboardService
    ''' <summary>
    ''' Only one timer is shared by all calls; the 30-second interval is replaced by CopyText before
    ''' every start.
    ''' </summary>
    Private Shared ReadOnly _timer As New Threading.DispatcherTimer(Threading.DispatcherPriority.Background) With {.Interval = TimeSpan.FromSeconds(30)}
    Private Shared _trackedHash As Byte() = Nothing

    Shared Sub New()
        AddHandler _timer.Tick, AddressOf ClipboardTimer_Tick
    End Sub

    Private Sub New()
    End Sub

    Public Shared Sub CopyText(value As String, Optional autoClearSeconds As Integer = 0)
        If value Is Nothing Then value = String.Empty
        ' Cancelling first stops an earlier copy's pending tick from clearing this new value.
        CancelPendingClear()
        Clipboard.SetText(value, TextDataFormat.UnicodeText)

        If autoClearSeconds <= 0 Then Exit Sub

        ' The delay is clamped to 10–120 seconds: 5 becomes 10, 300 becomes 120, 45 stays 45.
        Dim seconds = Math.Max(10, Math.Min(120, autoClearSeconds))
        Dim bytes As Byte() = Nothing
        Try
            bytes = Encoding.UTF8.GetBytes(value)
            _trackedHash = SHA256.HashData(bytes)
            _timer.Interval = TimeSpan.FromSeconds(seconds)
            _timer.Start()
        Finally
            SecureZero(bytes)
        End Try
    End Sub

    Public Shared Sub CancelPendingClear()
        _timer.Stop()
        SecureZero(_trackedHash)
        _trackedHash = Nothing
    End Sub

    Private Shared Sub ClipboardTimer_Tick(sender As Object, e As EventArgs)
        _timer.Stop()
        If _trackedHash Is Nothing OrElse _trackedHash.Length = 0 Then Exit Sub

        Dim currentBytes As Byte() = Nothing
        Dim currentHash As Byte() = Nothing
        Dim retry As Boolean = False

        Try
            ' Non-text content means something else was copied; the hash is still dropped in
            ' Finally.
            If Not Clipboard.ContainsText(TextDataFormat.UnicodeText) Then Exit Sub

            Dim currentValue = Clipboard.GetText(TextDataFormat.UnicodeText)
            currentBytes = Encoding.UTF8.GetBytes(currentValue)
            currentHash = SHA256.HashData(currentBytes)

            ' Clears only on a hash match, so text the user copied since is left alone.
            If currentHash.Length = _trackedHash.Length AndAlso CryptographicOperations.FixedTimeEquals(currentHash, _trackedHash) Then
                Clipboard.Clear()
            End If
        Catch ex As System.Runtime.InteropServices.ExternalException
            ' The clipboard is held by another process: keeps the hash and tries again later.
            retry = True
        Catch
        Finally
            SecureZero(currentBytes)
            SecureZero(currentHash)
            ' The tracked hash is dropped after the tick unless the clipboard could not be opened,
            ' so one copy clears at most once.
            If retry Then
                _timer.Start()
            Else
                SecureZero(_trackedHash)
                _trackedHash = Nothing
            End If
        End Try
    End Sub

    Private Shared Sub SecureZero(buffer As Byte())
        If buffer Is Nothing Then Exit Sub
        CryptographicOperations.ZeroMemory(buffer)
    End Sub
End Class
