' Works with the Windows clipboard through user32 and kernel32 so secret text can be shown there
' briefly and then replaced. Capture copies each readable format's raw bytes into a backup kept in
' Backups under the returned DataObject. PublishPrivateText writes the text with a random marker
' format and flags that keep it out of clipboard history, then reads it back and records
' sequence→marker in PrivateSequences. RestoreIfOwned, SchedulePrivateCleanup and SessionEnding
' overwrite the clipboard only while that exact version is still present. Every method that opens
' the clipboard must run on the UI dispatcher thread, because Open checks access; ReleaseBackup
' zeroes a backup once it is no longer needed.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Threading
Namespace Core


Partial Public NotInheritable Class QuickCryptClipboardService
    ''' <summary>
    ''' Name of the registered format that carries each publication's GUID marker, which is how a
    ''' clipboard version is recognised as one this class wrote.
    ''' </summary>
    Private Const PrivateFormat As String = "HeimdallQuickCryptPrivate"
    ''' <summary>
    ''' 0x2000000 bytes is 32 MiB; ReadBytes skips any format larger than that.
    ''' </summary>
    Private Const MaximumBytes As ULong = &H2000000UL
    ''' <summary>
    ''' Backups are keyed by the DataObject that Capture returns. The weak table drops an entry once
    ''' that object is unreachable, and ReleaseBackup zeroes and drops it earlier.
    ''' </summary>
    Private Shared ReadOnly Backups As New ConditionalWeakTable(Of DataObject, Dictionary(Of UInteger, Byte()))()
    ''' <summary>
    ''' An entry means a published private version still awaits cleanup. RestoreIfOwned,
    ''' ForgetPrivateVersion or the cleanup timer removes it.
    ''' </summary>
    Private Shared ReadOnly PrivateSequences As New Dictionary(Of UInteger, String)()
    ''' <summary>
    ''' Created lazily by Open; its handle becomes the clipboard owner window passed to
    ''' OpenClipboard.
    ''' </summary>
    Private Shared ClipboardWindow As HwndSource

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function OpenClipboard(hwnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function CloseClipboard() As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function EmptyClipboard() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function EnumClipboardFormats(format As UInteger) As UInteger
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetClipboardData(format As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsClipboardFormatAvailable(format As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetClipboardData(format As UInteger, handle As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function RegisterClipboardFormat(name As String) As UInteger
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GlobalSize(handle As IntPtr) As UIntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GlobalLock(handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GlobalUnlock(handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GlobalAlloc(flags As UInteger, bytes As UIntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GlobalFree(handle As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The shared constructor runs once, on first use of the class, so the session-ending handler
    ''' is attached exactly once.
    ''' </summary>
    Shared Sub New()
        AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
    End Sub

    Private Sub New()
    End Sub

    Private Shared Sub SessionEnding(reason As SessionEndReason)
        ' Invoke moves the work to the UI thread, because Open verifies dispatcher access and
        ' PrivateSequences has no locking.
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Try
                                                      Dim sequence = QuickCryptNative.GetClipboardSequenceNumber()
                                                      Dim marker As String = Nothing
                                                      If PrivateSequences.TryGetValue(sequence, marker) Then
                                                          ' With restore False no backup is used, and any
                                                          ' error is swallowed so session shutdown is never
                                                          ' blocked.
                                                          RestoreIfOwned(Nothing, sequence, False)
                                                      End If
                                                  Catch
                                                  End Try
                                              End Sub)
    End Sub

    Public Shared Function Capture() As DataObject
        Dim sequence As UInteger
        Return Capture(sequence)
    End Function

    ''' <summary>
    ''' The returned sequence is meant as PublishPrivateText's expectedSequence, so any clipboard
    ''' change in between makes publishing throw.
    ''' </summary>
    Public Shared Function ReadySequence() As UInteger
        Open()
        Try
            Dim sequence = QuickCryptNative.GetClipboardSequenceNumber()
            ' Zero cannot serve as a version check while formats exist, and every later comparison
            ' depends on sequences.
            If sequence = 0UI AndAlso EnumClipboardFormats(0UI) <> 0UI Then
                Throw New InvalidOperationException("Die Zwischenablage enthält Daten, aber Windows liefert keine gültige Änderungsnummer.")
            End If
            EnsureNotPendingPrivate(sequence)
            Return sequence
        Finally
            CloseClipboard()
        End Try
    End Function

    ''' <summary>
    ''' Throws only while a private version still sits on the clipboard, meaning its sequence is
    ''' tracked and the marker format still matches. This prevents backing up secret text as if it
    ''' were the user's data.
    ''' </summary>
    Private Shared Sub EnsureNotPendingPrivate(sequence As UInteger)
        Dim marker As String = Nothing
        If PrivateSequences.TryGetValue(sequence, marker) AndAlso String.Equals(ReadString(RegisterClipboardFormat(PrivateFormat)), marker, StringComparison.Ordinal) Then Throw New InvalidOperationException("Die letzte QuickCrypt-Zwischenablage wird noch bereinigt. Bitte einige Sekunden warten oder selbst einen anderen Text kopieren.")
    End Sub

    Public Shared Function Capture(ByRef sequence As UInteger) As DataObject
        Open()
        Try
            sequence = QuickCryptNative.GetClipboardSequenceNumber()
            EnsureNotPendingPrivate(sequence)
            Dim backup As New Dictionary(Of UInteger, Byte())()
            Dim data As New DataObject()
            Dim format = EnumClipboardFormats(0UI)
            Dim hadData = format <> 0UI
            If sequence = 0UI AndAlso hadData Then Throw New InvalidOperationException("Die Zwischenablage enthält Daten, aber Windows liefert keine gültige Änderungsnummer.")
            While format <> 0UI
                Try
                    ' Formats rejected by IsMemoryFormat, and reads that return Nothing, are left
                    ' out of both the backup and the DataObject.
                    Dim bytes = If(IsMemoryFormat(format), ReadBytes(format), Nothing)
                    If bytes IsNot Nothing Then
                        backup.Add(format, bytes)
                        Dim name = DataFormats.GetDataFormat(CInt(format)).Name
                        ' 13 is CF_UNICODETEXT and becomes a string cut at the first NUL. Every
                        ' other format becomes a read-only MemoryStream over the same array kept
                        ' in the backup.
                        If format = 13UI Then
                            data.SetData(name, ReadString(format), False)
                        Else
                            data.SetData(name, New MemoryStream(bytes, False), False)
                        End If
                    End If
                Catch ex As ExternalException
                Catch ex As InvalidOperationException
                End Try
                format = EnumClipboardFormats(format)
            End While
            ' If the sequence moved during enumeration, the backup could mix two clipboard
            ' versions.
            If QuickCryptNative.GetClipboardSequenceNumber() <> sequence Then Throw New InvalidOperationException("Die Zwischenablage wurde während der Sicherung geändert.")
            ' For example, if the clipboard holds only a bitmap (format 2), the backup is empty
            ' and this throws instead of later restoring nothing.
            If hadData AndAlso backup.Count = 0 Then Throw New InvalidOperationException("Die Zwischenablage enthält kein sicher wiederherstellbares Format.")
            Backups.Add(data, backup)
            Return data
        Finally
            CloseClipboard()
        End Try
    End Function

    ''' <summary>
    ''' Publishes against the current sequence and then forgets it at once, so no cleanup ever
    ''' removes this text and EnsureNotPendingPrivate will not block on it.
    ''' </summary>
    Public Shared Sub SetPrivateText(text As String)
        Dim sequence As UInteger
        Dim marker = PublishPrivateText(text, QuickCryptNative.GetClipboardSequenceNumber(), sequence)
        ForgetPrivateVersion(sequence, marker)
    End Sub

    Public Shared Function PublishPrivateText(text As String, expectedSequence As UInteger, ByRef sequence As UInteger) As String
        ' NUL is refused because ReadString cuts at the first NUL, which would make the read-back
        ' comparison fail.
        If text Is Nothing OrElse text.IndexOf(ChrW(0)) >= 0 Then Throw New ArgumentException("Der Text enthält ein nicht unterstütztes Nullzeichen.")
        Dim marker = Guid.NewGuid().ToString("N")
        ' The text and marker are NUL-terminated UTF-16 for ReadString. The three registered flags
        ' are 4-byte integers: 0 keeps the content out of clipboard history and the cloud
        ' clipboard, and 1 asks clipboard monitors to skip it.
        Dim bytes As New Dictionary(Of UInteger, Byte()) From {{13UI, System.Text.Encoding.Unicode.GetBytes(text & ChrW(0))}, {RegisterClipboardFormat(PrivateFormat), System.Text.Encoding.Unicode.GetBytes(marker & ChrW(0))}, {RegisterClipboardFormat("CanIncludeInClipboardHistory"), BitConverter.GetBytes(0)}, {RegisterClipboardFormat("CanUploadToCloudClipboard"), BitConverter.GetBytes(0)}, {RegisterClipboardFormat("ExcludeClipboardContentFromMonitorProcessing"), BitConverter.GetBytes(1)}}
        Open()
        Try
            ' Anything copied since the caller's ReadySequence or Capture call makes this throw
            ' instead of being overwritten.
            If QuickCryptNative.GetClipboardSequenceNumber() <> expectedSequence Then Throw New InvalidOperationException("Die Zwischenablage wurde zwischenzeitlich geändert.")
            WriteBytes(bytes)
        Finally
            CloseClipboard()
        End Try
        ' A second open reads back what other processes now see and picks up the sequence number
        ' the write produced.
        Open()
        Try
            If Not String.Equals(ReadString(RegisterClipboardFormat(PrivateFormat)), marker, StringComparison.Ordinal) OrElse Not String.Equals(ReadString(13UI), text, StringComparison.Ordinal) Then Throw New InvalidOperationException("Die Zwischenablage wurde nach dem Schreiben geändert.")
            sequence = QuickCryptNative.GetClipboardSequenceNumber()
            ' A zero sequence could not be tracked for cleanup, so the clipboard is emptied
            ' instead of leaving the secret untracked.
            If sequence = 0UI Then
                EmptyClipboard()
                Throw New InvalidOperationException("Windows konnte nach dem Schreiben keine gültige Zwischenablagenummer bestätigen.")
            End If
            PrivateSequences(sequence) = marker
            Return marker
        Finally
            CloseClipboard()
        End Try
    End Function

    ''' <summary>
    ''' The entry is removed only if its stored marker matches, so a caller holding an older marker
    ''' cannot drop a newer publication's entry.
    ''' </summary>
    Public Shared Sub ForgetPrivateVersion(sequence As UInteger, marker As String)
        Dim stored As String = Nothing
        If sequence <> 0UI AndAlso PrivateSequences.TryGetValue(sequence, stored) AndAlso String.Equals(stored, marker, StringComparison.Ordinal) Then PrivateSequences.Remove(sequence)
    End Sub

    Public Shared Function IsPrivateText(sequence As UInteger, marker As String, text As String) As Boolean
        Try
            Open()
            Try
                ' The sequence is read both before and after the two string reads, so both reads
                ' are confirmed to come from the same version.
                Return QuickCryptNative.GetClipboardSequenceNumber() = sequence AndAlso String.Equals(ReadString(RegisterClipboardFormat(PrivateFormat)), marker, StringComparison.Ordinal) AndAlso String.Equals(ReadString(13UI), text, StringComparison.Ordinal) AndAlso QuickCryptNative.GetClipboardSequenceNumber() = sequence
            Finally
                CloseClipboard()
            End Try
        Catch ex As ExternalException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a single open attempt. Returns True only if the clipboard still holds exactly this
    ''' text at this sequence, owned by a window of ownerProcess and without the private marker; a
    ''' zero sequence or process gives False.
    ''' </summary>
    Public Shared Function IsCopiedText(sequence As UInteger, ownerProcess As UInteger, text As String) As Boolean
        Try
            Open(False)
            Try
                Return sequence <> 0UI AndAlso ownerProcess <> 0UI AndAlso
                       QuickCryptNative.GetClipboardSequenceNumber() = sequence AndAlso
                       QuickCryptNative.WindowProcessId(QuickCryptNative.GetClipboardOwner()) = ownerProcess AndAlso
                       Not IsClipboardFormatAvailable(RegisterClipboardFormat(PrivateFormat)) AndAlso
                       String.Equals(ReadString(13UI), text, StringComparison.Ordinal) AndAlso
                       QuickCryptNative.GetClipboardSequenceNumber() = sequence
            Finally
                CloseClipboard()
            End Try
        Catch ex As ExternalException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first tick comes after 10 s, then one every second, for at most 5 ticks (10, 11, 12, 13,
    ''' 14 s). The timer stops when the entry is gone or replaced, when the clipboard has moved on
    ''' (the entry is dropped and nothing is written) or once RestoreIfOwned clears it. After five
    ''' failed ticks the entry stays.
    ''' </summary>
    Public Shared Sub SchedulePrivateCleanup(sequence As UInteger, marker As String)
        If sequence = 0UI OrElse String.IsNullOrEmpty(marker) Then Return
        ' DispatcherTimer ticks on this dispatcher, so the handler shares the UI thread with every
        ' other method here.
        Application.Current.Dispatcher.VerifyAccess()
        Dim timer As New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromSeconds(10)}
        Dim attempts = 0
        AddHandler timer.Tick, Sub()
                                   Dim stored As String = Nothing
                                   Try
                                       If Not PrivateSequences.TryGetValue(sequence, stored) OrElse Not String.Equals(stored, marker, StringComparison.Ordinal) Then
                                           timer.Stop()
                                           Return
                                       End If
                                       If QuickCryptNative.GetClipboardSequenceNumber() <> sequence Then
                                           PrivateSequences.Remove(sequence)
                                           timer.Stop()
                                           Return
                                       End If
                                       RestoreIfOwned(Nothing, sequence, False)
                                       If Not PrivateSequences.ContainsKey(sequence) Then
                                           timer.Stop()
                                           Return
                                       End If
                                   Catch
                                   End Try
                                   ' A tick that threw also counts as an attempt.
                                   attempts += 1
                                   If attempts >= 5 Then
                                       timer.Stop()
                                   Else
                                       timer.Interval = TimeSpan.FromSeconds(1)
                                   End If
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Runs the same checks as IsCopiedText within one open session, and any mismatch leaves the
    ''' clipboard untouched. With restore True the saved backup is written, or nothing at all if
    ''' none is stored; with restore False an empty dictionary goes to WriteBytes.
    ''' </summary>
    Public Shared Sub RestoreCopiedText(saved As DataObject, sequence As UInteger, sourceProcess As UInteger, text As String, restore As Boolean)
        Try
            Open()
            Try
                If QuickCryptNative.GetClipboardSequenceNumber() <> sequence OrElse
                   QuickCryptNative.WindowProcessId(QuickCryptNative.GetClipboardOwner()) <> sourceProcess OrElse
                   IsClipboardFormatAvailable(RegisterClipboardFormat(PrivateFormat)) OrElse
                   Not String.Equals(ReadString(13UI), text, StringComparison.Ordinal) OrElse
                   QuickCryptNative.GetClipboardSequenceNumber() <> sequence Then Return
                Dim backup As Dictionary(Of UInteger, Byte()) = Nothing
                If restore Then
                    If saved Is Nothing OrElse Not Backups.TryGetValue(saved, backup) Then Return
                End If
                WriteBytes(If(backup, New Dictionary(Of UInteger, Byte())()))
            Finally
                CloseClipboard()
            End Try
        Catch ex As ExternalException
        End Try
    End Sub

    ''' <summary>
    ''' MemoryStream(bytes, False) wraps the array without copying, so zeroing the backup also
    ''' blanks the streams inside the DataObject. The string kept for format 13 is a separate object
    ''' and is not zeroed here.
    ''' </summary>
    Public Shared Sub ReleaseBackup(saved As DataObject)
        If saved Is Nothing Then Return
        Dim backup As Dictionary(Of UInteger, Byte()) = Nothing
        If Backups.TryGetValue(saved, backup) Then
            For Each bytes In backup.Values : Security.Cryptography.CryptographicOperations.ZeroMemory(bytes) : Next
            Backups.Remove(saved)
        End If
    End Sub

    ''' <summary>
    ''' Writes only when the tracked private version is still current, checked by sequence and
    ''' marker. The backup is used only when restore is True and saved is given; with saved Nothing
    ''' an empty dictionary is written. With restore True and no stored backup it returns and keeps
    ''' the entry.
    ''' </summary>
    Public Shared Sub RestoreIfOwned(saved As DataObject, sequence As UInteger, restore As Boolean)
        Try
            Open()
            Try
                If QuickCryptNative.GetClipboardSequenceNumber() <> sequence Then Return
                Dim marker As String = Nothing
                If Not PrivateSequences.TryGetValue(sequence, marker) OrElse Not String.Equals(ReadString(RegisterClipboardFormat(PrivateFormat)), marker, StringComparison.Ordinal) Then Return
                Dim backup As Dictionary(Of UInteger, Byte()) = Nothing
                If restore AndAlso saved IsNot Nothing AndAlso Not Backups.TryGetValue(saved, backup) Then Return
                WriteBytes(If(backup, New Dictionary(Of UInteger, Byte())()))
                ' The entry is removed only after WriteBytes returns.
                PrivateSequences.Remove(sequence)
            Finally
                CloseClipboard()
            End Try
        Catch ex As ExternalException
        End Try
    End Sub

    Private Shared Sub Open(Optional retry As Boolean = True)
        Application.Current.Dispatcher.VerifyAccess()
        ' ParentWindow -3 is HWND_MESSAGE, which makes this a message-only window that never
        ' appears on screen.
        If ClipboardWindow Is Nothing OrElse ClipboardWindow.IsDisposed Then ClipboardWindow = New HwndSource(New HwndSourceParameters("Heimdall QuickCrypt Clipboard") With {.ParentWindow = New IntPtr(-3), .WindowStyle = 0, .Width = 0, .Height = 0})
        Dim lastError = 0
        ' With retry, attempts 0–10 give 11 tries with a 50 ms pause after each failure except the
        ' last, about 500 ms in total. Without retry there is one try.
        For attempt = 0 To If(retry, 10, 0)
            If OpenClipboard(ClipboardWindow.Handle) Then Return
            lastError = Marshal.GetLastWin32Error()
            If retry AndAlso attempt < 10 Then Thread.Sleep(50)
        Next
        Throw New ExternalException("Die Zwischenablage konnte auch nach mehreren Versuchen nicht geöffnet werden (Windows-Fehler " & lastError.ToString() & "). Bitte kurz warten und erneut versuchen.")
    End Sub

    ''' <summary>
    ''' Returns False for CF_BITMAP (2), CF_METAFILEPICT (3), CF_PALETTE (9), CF_ENHMETAFILE (14),
    ''' the owner-display range 128–142 and the private and GDI-object ranges 512–1023. Capture
    ''' backs up only formats that pass.
    ''' </summary>
    Private Shared Function IsMemoryFormat(format As UInteger) As Boolean
        Return format <> 2UI AndAlso format <> 3UI AndAlso
               format <> 9UI AndAlso format <> 14UI AndAlso
               (format < 128UI OrElse format > 142UI) AndAlso
               (format < 512UI OrElse format > 1023UI)
    End Function

    Private Shared Function ReadBytes(format As UInteger) As Byte()
        Dim handleValue = GetClipboardData(format)
        If handleValue = IntPtr.Zero Then Return Nothing
        Dim size = GlobalSize(handleValue).ToUInt64()
        ' The 32 MiB cap also keeps CInt from overflowing. A size of 6 gives indices 0..5, which
        ' is 6 bytes.
        If size = 0UL OrElse size > MaximumBytes Then Return Nothing
        Dim data = GlobalLock(handleValue)
        If data = IntPtr.Zero Then Return Nothing
        Try
            Dim bytes(CInt(size - 1UL)) As Byte
            Marshal.Copy(data, bytes, 0, bytes.Length)
            Return bytes
        Finally
            ' Unlocking in Finally releases the lock even if the copy throws.
            GlobalUnlock(handleValue)
        End Try
    End Function

    Private Shared Function ReadString(format As UInteger) As String
        Dim bytes = ReadBytes(format)
        ' An odd byte count cannot be UTF-16. For example, "ab" plus NUL is 6 bytes and yields
        ' "ab"; data without any NUL yields Nothing.
        If bytes Is Nothing OrElse bytes.Length Mod 2 <> 0 Then Return Nothing
        Dim text = System.Text.Encoding.Unicode.GetString(bytes)
        Dim index = text.IndexOf(ChrW(0))
        If index < 0 Then Return Nothing
        Return text.Substring(0, index)
    End Function

End Class

End Namespace
