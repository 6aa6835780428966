' Models the in-memory quick-crypt key snapshot, which wipes its key bytes on disposal. Also
' models the settings payload with its defaults and a key descriptor for display.
Namespace Models

Public Class QuickCryptSnapshot
    Implements IDisposable

    Public Property Data As QuickCryptProfilePayload

    ''' <summary>
    ''' Zeroes every key's bytes before releasing the payload. A second call does nothing, because
    ''' Data is then Nothing and the outer check skips the loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Data IsNot Nothing Then
            If Data.Keys IsNot Nothing Then
                For Each key As QuickCryptKeyPayload In Data.Keys
                    ' ZeroMemory clears the array itself, so the stored key bytes are zeroed.
                    If key.KeyBytes IsNot Nothing Then Security.Cryptography.CryptographicOperations.ZeroMemory(key.KeyBytes)
                Next
            End If
            Data = Nothing
        End If
    End Sub

End Class

Public Class QuickCryptSettingsPayload

    Public Property HotkeyEnabled As Boolean = False
    ''' <summary>
    ''' Two bit flags combined: &amp;H2 Or &amp;H4 gives 6. The read hotkey below uses the same
    ''' value.
    ''' </summary>
    Public Property HotkeyModifiers As Integer = &H2 Or &H4
    Public Property HotkeyVirtualKey As Integer = &H55

    Public Property ReadHotkeyModifiers As Integer = &H2 Or &H4
    Public Property ReadHotkeyVirtualKey As Integer = &H49
    Public Property DefaultKeyId As String = ""
    Public Property LastUsedKeyId As String = ""
    Public Property UseLastKey As Boolean = False
    Public Property ShowKeySelection As Boolean = False
    Public Property PreferSelection As Boolean = True
    Public Property UseWholeField As Boolean = True
    Public Property RestoreClipboard As Boolean = True
    Public Property PeekTopmost As Boolean = False
    ''' <summary>
    ''' 262144 KiB is 256 MiB.
    ''' </summary>
    Public Property ManualMemoryKiB As Integer = 262144
    Public Property ManualIterations As Integer = 4
    Public Property TryOtherKeys As Boolean = False
End Class

Public Class QuickCryptKeyInfo

    Public Property KeyId As String
    Public Property DisplayName As String
    ''' <summary>
    ''' Returns DisplayName so that anything showing this object through ToString shows the name. If
    ''' DisplayName is unset, the result is Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
