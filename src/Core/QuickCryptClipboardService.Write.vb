Imports System.Runtime.InteropServices

Namespace Core
Partial Public NotInheritable Class QuickCryptClipboardService
    ''' <summary>
    ''' GMEM_MOVEABLE: SetClipboardData requires a movable block.
    ''' </summary>
    Private Const GmemMoveable As UInteger = &H2UI

    ''' <summary>
    ''' Replaces the clipboard content with the given formats. The clipboard must be open. An empty
    ''' dictionary just empties the clipboard.
    ''' </summary>
    Private Shared Sub WriteBytes(formats As Dictionary(Of UInteger, Byte()))
        If Not EmptyClipboard() Then Throw New ExternalException("Die Zwischenablage konnte nicht geleert werden.", Marshal.GetLastWin32Error())
        For Each entry In formats
            Dim handle = GlobalAlloc(GmemMoveable, New UIntPtr(CULng(Math.Max(entry.Value.Length, 1))))
            If handle = IntPtr.Zero Then Throw New ExternalException("Für die Zwischenablage ist nicht genug Speicher frei.")
            Dim data = GlobalLock(handle)
            If data = IntPtr.Zero Then
                GlobalFree(handle)
                Throw New ExternalException("Für die Zwischenablage ist nicht genug Speicher frei.")
            End If
            Try
                Marshal.Copy(entry.Value, 0, data, entry.Value.Length)
            Finally
                GlobalUnlock(handle)
            End Try
            ' On success the system owns the block; only a refused block is freed here.
            If SetClipboardData(entry.Key, handle) = IntPtr.Zero Then
                Dim lastError = Marshal.GetLastWin32Error()
                GlobalFree(handle)
                Throw New ExternalException("Die Zwischenablage konnte nicht beschrieben werden.", lastError)
            End If
        Next
    End Sub

    ''' <summary>
    ''' One attempt to read text that another application copied after afterSequence. True only for
    ''' a newer clipboard version without the private marker, with readable Unicode text, an owner
    ''' process and an unchanged sequence number across the read.
    ''' </summary>
    Public Shared Function TryReadCopiedText(afterSequence As UInteger, ByRef sequence As UInteger, ByRef text As String, ByRef ownerProcess As UInteger) As Boolean
        sequence = 0UI
        text = Nothing
        ownerProcess = 0UI
        Try
            Open(False)
        Catch ex As ExternalException
            Return False
        End Try
        Try
            Dim current = QuickCryptNative.GetClipboardSequenceNumber()
            If current <= afterSequence OrElse IsClipboardFormatAvailable(RegisterClipboardFormat(PrivateFormat)) Then Return False
            Dim copied = ReadString(13UI)
            Dim owner = QuickCryptNative.WindowProcessId(QuickCryptNative.GetClipboardOwner())
            If copied Is Nothing OrElse owner = 0UI OrElse QuickCryptNative.GetClipboardSequenceNumber() <> current Then Return False
            sequence = current
            text = copied
            ownerProcess = owner
            Return True
        Finally
            CloseClipboard()
        End Try
    End Function
End Class
End Namespace
