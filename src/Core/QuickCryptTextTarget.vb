' Runs a clipboard round trip against a text field in another application's foreground window.
' CaptureAsync records the window and its focused control, optionally backs up the clipboard, and
' puts a unique placeholder on the clipboard. It then sends the C key through ControlKey until a
' newer clipboard version holding the field's text appears. ReplaceAsync checks that the field
' still holds that text, publishes the result, sends the paste key and reads the field back to
' confirm it. EnsureCurrent and EnsurePrivateClipboard run between steps, so a changed session,
' window, focus or clipboard ends the flow with an exception. The ownership flags decide whether
' CompleteClipboard restores at once or only schedules cleanup, and Dispose always calls it.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Core
Partial Public NotInheritable Class QuickCryptTextTarget
    Implements IDisposable

    ''' <summary>
    ''' Every polling loop waits this long between clipboard checks, so 20 attempts add up to 1000
    ''' milliseconds of waiting.
    ''' </summary>
    Private Const RetryDelayMilliseconds As Integer = 50
    ''' <summary>
    ''' Polling budget for the initial capture, for the copy before pasting, and for each
    ''' second-copy confirmation in CopyAsync.
    ''' </summary>
    Private Const ClipboardAttempts As Integer = 20

    ' Mehrfaches "Kopieren anfordern" gegen langsame Anwendungen.
    Private Const PasteAttempts As Integer = 40
    Private Const ReadbackCopyRetries As Integer = 3
    ''' <summary>
    ''' Extra wait before the second readback after a mismatching first one, giving the application
    ''' time to finish applying the paste.
    ''' </summary>
    Private Const PasteSettlingMilliseconds As Integer = 250
    ''' <summary>
    ''' Win32 GWL_STYLE index and ES_READONLY edit style bit, both read by EnsureNativeWritable.
    ''' </summary>
    Private Const GwlStyle As Int32 = -16
    Private Const EsReadOnly As Int32 = &H800

    ''' <summary>
    ''' Win32 call that fills the buffer with the window class name and returns its length, or zero
    ''' on failure.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClassNameW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetClassName(hwnd As IntPtr, className As StringBuilder, maximum As Int32) As Int32
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLongW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetWindowLong(hwnd As IntPtr, index As Int32) As Int32
    End Function

    ''' <summary>
    ''' Source window handle; EnsureCurrent compares it with the current foreground window.
    ''' </summary>
    Public ReadOnly Property Foreground As IntPtr
    ''' <summary>
    ''' Text captured from the field; ReplaceAsync compares a fresh copy against it before pasting,
    ''' and Dispose clears it.
    ''' </summary>
    Public Property Text As String

    ''' <summary>
    ''' The constructor rejects zero here, and also this application's own process id.
    ''' </summary>
    Private ReadOnly _sourceProcess As UInt32
    ''' <summary>
    ''' Focused control inside the source window at construction; a different focus later aborts the
    ''' flow.
    ''' </summary>
    Private ReadOnly _focusedWindow As IntPtr
    ''' <summary>
    ''' True in read mode: no select step, no writability check, no paste, and the clipboard is
    ''' completed right after capture.
    ''' </summary>
    Private ReadOnly _selectionOnly As Boolean
    Private ReadOnly _restore As Boolean
    Private ReadOnly _readHotkeyText As String
    Private ReadOnly _placeholder As String
    ''' <summary>
    ''' Set only when RestoreClipboard is on; released in Dispose.
    ''' </summary>
    Private _saved As System.Windows.DataObject
    ''' <summary>
    ''' These four fields describe the clipboard version this instance published itself, and
    ''' EnsurePrivateClipboard requires _ownsPrivate plus a match on sequence, marker and text.
    ''' </summary>
    Private _privateSequence As UInt32
    Private _privateMarker As String
    Private _privateText As String
    Private _ownsPrivate As Boolean
    ''' <summary>
    ''' Version, owning process and text of the clipboard content produced by the application's
    ''' copy; _ownsCopy means CompleteClipboard treats that version as this instance's to restore.
    ''' </summary>
    Private _copiedSequence As UInt32
    Private _copiedProcess As UInt32
    Private _copiedText As String
    Private _ownsCopy As Boolean
    ''' <summary>
    ''' _pasteSent is set just before the paste key, and _pasteConfirmed only after a matching
    ''' readback. While only the first is set, CompleteClipboard leaves the clipboard alone and just
    ''' schedules cleanup.
    ''' </summary>
    Private _pasteSent As Boolean
    Private _pasteConfirmed As Boolean
    Private _deferredCleanupScheduled As Boolean
    Private _disposed As Boolean

    Private Sub New(settings As Models.QuickCryptSettingsPayload, selectionOnly As Boolean, sourceWindow As IntPtr)
        ' A fresh GUID in N format makes each instance's placeholder text differ from any other
        ' run's.
        _placeholder = "[Heimdall QuickCrypt " & Guid.NewGuid().ToString("N") & "]"
        Foreground = sourceWindow
        _sourceProcess = QuickCryptNative.WindowProcessId(Foreground)
        _focusedWindow = QuickCryptNative.FocusWindow(Foreground)
        _selectionOnly = selectionOnly
        _restore = settings.RestoreClipboard
        _readHotkeyText = QuickCryptHotkeyService.FormatHotkey(settings.ReadHotkeyModifiers, settings.ReadHotkeyVirtualKey)

        ' Throwing here happens before the clipboard is touched, so the hotkey must be triggered
        ' while another application is in front.
        If Foreground = IntPtr.Zero OrElse _sourceProcess = 0UI OrElse _sourceProcess = CUInt(Environment.ProcessId) Then
            Throw New InvalidOperationException("Bitte den Schnellzugriff in der gewünschten Anwendung auslösen.")
        End If
    End Sub

    ''' <summary>
    ''' Any failure disposes the partly built target and rethrows, and Dispose restores or defers
    ''' according to the ownership flags.
    ''' </summary>
    Public Shared Async Function CaptureAsync(settings As Models.QuickCryptSettingsPayload, stamp As QuickCryptSessionStamp, selectionOnly As Boolean, sourceWindow As IntPtr) As Task(Of QuickCryptTextTarget)
        Dim target = New QuickCryptTextTarget(settings, selectionOnly, sourceWindow)
        Try
            target.EnsureCurrent(stamp)
            target.EnsureNativeWritable()
            Dim oldSequence As UInt32
            ' oldSequence is filled by either call and becomes the version the placeholder is
            ' published against.
            If settings.RestoreClipboard Then
                target._saved = QuickCryptClipboardService.Capture(oldSequence)
            Else
                oldSequence = QuickCryptClipboardService.ReadySequence()
            End If
            target.EnsureCurrent(stamp)
            ' The placeholder gives CopyAsync a known private version, and only a clipboard
            ' version after it counts as the application's copy.
            target.PublishPlaceholder(oldSequence)
            ' Read mode copies the existing selection; transform mode sends the A key first. Two
            ' copy rounds share 20 polls, 10 each.
            target.Text = Await target.CopyAsync(stamp, Not selectionOnly, ClipboardAttempts, copyTries:=2)
            ' An empty copy counts as failure, and read mode reports it with a selection hint.
            If String.IsNullOrEmpty(target.Text) Then
                If selectionOnly Then
                    Throw New InvalidOperationException(target.ReadSelectionHint())
                End If
                Throw New InvalidOperationException("Kein Text übernommen. Zum Lesen bitte eine verschlüsselte Nachricht markieren; zum Umwandeln das Eingabefeld fokussieren.")
            End If
            target.EnsureCurrent(stamp)
            If selectionOnly Then
                ' Read mode is finished with the clipboard here, so the backup or earlier state
                ' goes back at once.
                target.CompleteClipboard()
            Else
                ' Transform mode covers the copied text with a placeholder chained to the copied
                ' version and keeps it until ReplaceAsync.
                target.PublishPlaceholder(target._copiedSequence)
            End If
            Return target
        Catch
            target.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The previous private version is forgotten only after the new one is published, and ownership
    ''' moves from any copied version to the new placeholder.
    ''' </summary>
    Private Sub PublishPlaceholder(expectedSequence As UInt32)
        Dim oldSequence = _privateSequence
        Dim oldMarker = _privateMarker
        Dim sequence As UInt32
        Dim marker = QuickCryptClipboardService.PublishPrivateText(_placeholder, expectedSequence, sequence)
        QuickCryptClipboardService.ForgetPrivateVersion(oldSequence, oldMarker)
        _privateSequence = sequence
        _privateMarker = marker
        _privateText = _placeholder
        _ownsPrivate = True
        _ownsCopy = False
    End Sub

    ''' <summary>
    ''' Stops the flow once the session is no longer the captured one, or the source window or its
    ''' focused control has changed, so no keystroke or paste reaches another target.
    ''' </summary>
    Private Sub EnsureCurrent(stamp As QuickCryptSessionStamp)
        If stamp Is Nothing OrElse Not stamp.IsCurrent() Then
            Throw New InvalidOperationException("Die Sitzung wurde beendet oder gewechselt. Der Vorgang wurde abgebrochen.")
        End If
        If QuickCryptNative.GetForegroundWindow() <> Foreground OrElse QuickCryptNative.FocusWindow(Foreground) <> _focusedWindow Then
            Throw New InvalidOperationException("Das Zielfenster oder Eingabefeld wurde gewechselt. Der Vorgang wurde abgebrochen.")
        End If
    End Sub

    Private Function ReadSelectionHint() As String
        Return "Kein Text ausgewählt." & Environment.NewLine &
               "Bitte markieren Sie den verschlüsselten Text und drücken Sie erneut " & _readHotkeyText & "."
    End Function

    ''' <summary>
    ''' Example: expected "a" CRLF "b" and actual "a" LF "b" LF both normalize to LF endings and
    ''' match through the single trailing line end; two trailing LFs would not match.
    ''' </summary>
    Private Shared Function MatchesEditorReadback(expected As String, actual As String) As Boolean
        If String.Equals(expected, actual, StringComparison.Ordinal) Then
            Return True
        End If
        ' Both null already matched above, so one null side here cannot match.
        If expected Is Nothing OrElse actual Is Nothing Then
            Return False
        End If
        ' Zeilenenden normalisieren: manche Editoren schreiben beim Einfügen
        ' andere Zeilenenden. Der Zeichengehalt ist dann identisch.
        Dim normalize = Function(input As String) input.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim nExpected = normalize(expected)
        Dim nActual = normalize(actual)
        If String.Equals(nExpected, nActual, StringComparison.Ordinal) Then
            Return True
        End If
        ' Ein einziges angehängtes Zeilenende wird toleriert. Mehrere zusätzliche
        ' Zeilenenden oder verschiedene Inhalte nicht.
        Return String.Equals(nActual, nExpected & vbLf, StringComparison.Ordinal)
    End Function

    Private Sub EnsurePrivateClipboard()
        ' Throws unless this instance still owns the private version and the service confirms
        ' sequence, marker and text.
        If Not (_ownsPrivate AndAlso QuickCryptClipboardService.IsPrivateText(_privateSequence, _privateMarker, _privateText)) Then
            Throw New InvalidOperationException("Die Zwischenablage wurde zwischenzeitlich geändert. Der Vorgang wurde abgebrochen.")
        End If
    End Sub

    ''' <summary>
    ''' Only standard Edit, RichEdit and Windows Forms edit classes are inspected. No focused
    ''' control, an unreadable class name or any other class passes without a check.
    ''' </summary>
    Private Sub EnsureNativeWritable()
        If _selectionOnly Then Return
        Dim focusedWindow = QuickCryptNative.FocusWindow(Foreground)
        If focusedWindow = IntPtr.Zero Then Return

        Dim className As New StringBuilder(256)
        If GetClassName(focusedWindow, className, className.Capacity) = 0 Then Return

        Dim nativeClassName = className.ToString()
        If Not String.Equals(nativeClassName, "Edit", StringComparison.OrdinalIgnoreCase) AndAlso
           Not nativeClassName.StartsWith("RichEdit", StringComparison.OrdinalIgnoreCase) AndAlso
           Not nativeClassName.StartsWith("WindowsForms10.EDIT.", StringComparison.OrdinalIgnoreCase) AndAlso
           Not nativeClassName.StartsWith("WindowsForms10.RichEdit", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim style = GetWindowLong(focusedWindow, GwlStyle)
        ' ES_READONLY makes the control refuse user edits, so the user is pointed to the read
        ' hotkey instead.
        If (style And EsReadOnly) <> 0 Then
            Throw New InvalidOperationException("Dieses Textfeld ist schreibgeschützt. Mit " & _readHotkeyText &
                                               " kannst du eine verschlüsselte Nachricht ansehen, ohne sie zu verändern.")
        End If
    End Sub

    ''' <summary>
    ''' If a paste was sent but not confirmed, the application may still read it, so the private
    ''' version stays and cleanup is scheduled once. Otherwise an owned copy or owned private
    ''' version goes to its restore call. Clearing both flags makes a later call do nothing.
    ''' </summary>
    Private Sub CompleteClipboard()
        If _pasteSent AndAlso
           Not _pasteConfirmed Then
            If _ownsPrivate AndAlso Not _deferredCleanupScheduled Then
                QuickCryptClipboardService.SchedulePrivateCleanup(_privateSequence, _privateMarker)
                _deferredCleanupScheduled = True
            End If
            Return
        End If

        If _ownsCopy Then
            QuickCryptClipboardService.RestoreCopiedText(_saved, _copiedSequence, _copiedProcess, _copiedText, _restore)
        ElseIf _ownsPrivate Then
            QuickCryptClipboardService.RestoreIfOwned(_saved, _privateSequence, _restore)
        End If
        _ownsCopy = False
        _ownsPrivate = False
    End Sub

    ' Vollständige Bereinigung: stellt die Zwischenablage wieder her und
    ' verwirft die gehaltenen Texte.
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        Try
            CompleteClipboard()
        Finally
            QuickCryptClipboardService.ReleaseBackup(_saved)
            _saved = Nothing
            _copiedText = Nothing
            _privateText = Nothing
            Text = Nothing
            _disposed = True
        End Try
    End Sub

    ''' <summary>
    ''' Spreads the given polls of 50 ms over copyTries rounds, and each round ends by checking that
    ''' the clipboard is still ours before the next copy is sent. With confirmSource in transform
    ''' mode, a second identical copy must confirm the first.
    ''' </summary>
    Private Async Function CopyAsync(stamp As QuickCryptSessionStamp, selectAll As Boolean, attempts As Integer, Optional copyTries As Integer = 1, Optional confirmSource As Boolean = True) As Task(Of String)
        If attempts < 1 OrElse copyTries < 1 Then Throw New ArgumentOutOfRangeException(NameOf(attempts))
        Dim elapsedDelayRounds = 0
        For copyRound = 1 To copyTries
            EnsureCurrent(stamp)
            EnsurePrivateClipboard()
            If selectAll Then
                ' When selectAll is set, the A key (&H41) goes through ControlKey before the C key
                ' (&H43), with a pause and fresh checks between them.
                QuickCryptNative.ControlKey(&H41)
                Await Task.Delay(RetryDelayMilliseconds)
                EnsureCurrent(stamp)
                EnsurePrivateClipboard()
            End If

            EnsureCurrent(stamp)
            EnsurePrivateClipboard()
            ' The snapshot taken before the C key is the version TryReadCopiedText must look past.
            Dim privateSeq = _privateSequence
            QuickCryptNative.ControlKey(&H43)

            Dim remainingCopyRounds = copyTries - copyRound + 1
            ' Splits the remaining polls over the remaining rounds, rounding up. For example, 40
            ' polls over 3 rounds give 14, then the ceiling of 26/2, 13, then 13, which totals 40.
            Dim delayRounds = CInt(Math.Ceiling((attempts - elapsedDelayRounds) / CDbl(remainingCopyRounds)))
            For attempt = 1 To delayRounds
                Await Task.Delay(RetryDelayMilliseconds)
                EnsureCurrent(stamp)
                Dim copiedText As String = Nothing
                Dim sequenceNumber As UInt32
                Dim copiedProcess As UInt32
                ' Kopie nur übernehmen, wenn nach unserer privaten Version eine neue Kopierversion erschien.
                If QuickCryptClipboardService.TryReadCopiedText(privateSeq, sequenceNumber, copiedText, copiedProcess) Then
                    If _ownsPrivate Then
                        QuickCryptClipboardService.ForgetPrivateVersion(_privateSequence, _privateMarker)
                    End If
                    ' Ownership is recorded before confirmation, so a failing confirmation still
                    ' leaves the copied version to CompleteClipboard on dispose.
                    _copiedProcess = copiedProcess
                    _copiedSequence = sequenceNumber
                    _copiedText = copiedText
                    _ownsCopy = True
                    _ownsPrivate = False
                    ' The version must be unchanged. Then, after resending A when selectAll, a
                    ' second C must produce a later version with exactly the same text within 20
                    ' polls.
                    If confirmSource AndAlso Not _selectionOnly Then
                        If Not QuickCryptClipboardService.IsCopiedText(sequenceNumber, copiedProcess, copiedText) Then
                            Throw New InvalidOperationException("Der kopierte Text wurde zwischenzeitlich geändert.")
                        End If
                        If selectAll Then
                            QuickCryptNative.ControlKey(&H41)
                            Await Task.Delay(RetryDelayMilliseconds)
                            EnsureCurrent(stamp)
                            If Not QuickCryptClipboardService.IsCopiedText(sequenceNumber, copiedProcess, copiedText) Then
                                Throw New InvalidOperationException("Die Zwischenablage wurde während der Kopierprüfung geändert.")
                            End If
                        End If
                        Dim initialText = copiedText
                        Dim initialSequence = sequenceNumber
                        QuickCryptNative.ControlKey(&H43)
                        Dim readbackConfirmed = False
                        For readbackAttempt = 1 To ClipboardAttempts
                            Await Task.Delay(RetryDelayMilliseconds)
                            EnsureCurrent(stamp)
                            Dim readbackText As String = Nothing
                            Dim readbackSequence As UInt32
                            Dim readbackProcess As UInt32
                            ' Polls that still show the first copy's version are skipped.
                            If Not QuickCryptClipboardService.TryReadCopiedText(initialSequence, readbackSequence, readbackText, readbackProcess) Then Continue For
                            If Not String.Equals(initialText, readbackText, StringComparison.Ordinal) Then
                                Throw New InvalidOperationException("Zwei Kopiervorgänge lieferten unterschiedliche Daten. Bitte erneut versuchen.")
                            End If
                            sequenceNumber = readbackSequence
                            copiedText = readbackText
                            copiedProcess = readbackProcess
                            readbackConfirmed = True
                            Exit For
                        Next
                        If Not readbackConfirmed Then
                            Throw New InvalidOperationException("Die Herkunft des kopierten Feldtextes konnte nicht durch einen zweiten Kopiervorgang bestätigt werden.")
                        End If
                    End If
                    ' The confirmed readback version replaces the first copy as the owned one.
                    _copiedProcess = copiedProcess
                    _copiedSequence = sequenceNumber
                    _copiedText = copiedText
                    _ownsCopy = True
                    _ownsPrivate = False
                    Return copiedText
                End If
            Next
            elapsedDelayRounds += delayRounds
            EnsureCurrent(stamp)
            EnsurePrivateClipboard()
        Next
        ' When all rounds run out, read mode without selectAll reports a missing selection and
        ' every other case a copy failure.
        If _selectionOnly AndAlso Not selectAll Then
            Throw New InvalidOperationException(ReadSelectionHint())
        End If
        Throw New InvalidOperationException("Die Anwendung hat auch nach erneuter Kopieranforderung keinen frischen Text geliefert. Bitte den Feldinhalt prüfen und erneut versuchen.")
    End Function

    ''' <summary>
    ''' Works in transform mode only: it confirms the field still holds Text, publishes result,
    ''' sends A then V (&amp;H56), and reads the field back. The clipboard is restored only after a
    ''' matching readback.
    ''' </summary>
    Public Async Function ReplaceAsync(result As String, stamp As QuickCryptSessionStamp) As Task
        If _selectionOnly Then Throw New InvalidOperationException("Der Lesezugriff fügt keinen Text ein.")

        EnsureCurrent(stamp)
        EnsureNativeWritable()
        ' Any edit since capture stops the flow here, before anything is pasted.
        Dim freshCopy = Await CopyAsync(stamp, True, ClipboardAttempts, copyTries:=2)
        If Not String.Equals(freshCopy, Text, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Der Feldinhalt wurde geändert. Es wurde nichts eingefügt.")
        End If
        EnsureCurrent(stamp)
        EnsureNativeWritable()
        ' Publishing against _copiedSequence chains the result to the copy just confirmed.
        _privateMarker = QuickCryptClipboardService.PublishPrivateText(result, _copiedSequence, _privateSequence)
        _privateText = result
        _ownsPrivate = True
        _ownsCopy = False
        EnsureCurrent(stamp)
        QuickCryptNative.ControlKey(&H41)
        Await Task.Delay(RetryDelayMilliseconds)
        EnsurePrivateClipboard()
        EnsureCurrent(stamp)
        EnsureNativeWritable()
        ' Set before the paste key, so any failure from here leaves result on the clipboard with
        ' only deferred cleanup instead of restoring under a pending paste.
        _pasteSent = True
        Try
            QuickCryptNative.ControlKey(&H56)
            ' Five pauses, 250 ms in all, during which the clipboard must keep holding result.
            For sendAttempt = 1 To 5
                Await Task.Delay(RetryDelayMilliseconds)
                EnsureCurrent(stamp)
                EnsurePrivateClipboard()
            Next

            ' Readback sends A and C without second-copy confirmation, using 40 polls over 3
            ' rounds and measured against result as the private version.
            Dim firstEditorReadback = Await CopyAsync(stamp, True, PasteAttempts, copyTries:=3, confirmSource:=False)
            ' A mismatch may be a paste still in progress. After 250 ms the readback copy must
            ' still be on the clipboard, and a placeholder then becomes the version the second
            ' readback is measured against.
            If Not MatchesEditorReadback(result, firstEditorReadback) Then
                Await Task.Delay(PasteSettlingMilliseconds)
                EnsureCurrent(stamp)
                If Not _ownsCopy OrElse Not QuickCryptClipboardService.IsCopiedText(_copiedSequence, _copiedProcess, _copiedText) Then
                    Throw New InvalidOperationException("Die Zwischenablage wurde vor der zweiten Einfügekontrolle geändert.")
                End If
                PublishPlaceholder(_copiedSequence)
                Dim secondEditorReadback = Await CopyAsync(stamp, True, PasteAttempts, copyTries:=3, confirmSource:=False)
                If Not MatchesEditorReadback(result, secondEditorReadback) Then
                    ' Only the lengths go into the message, never the texts.
                    Throw New InvalidOperationException("Der zurückgelesene Text weicht auch bei der zweiten Kontrolle ab (Ergebnis: " & result.Length.ToString() & " Zeichen, Rücklesung: " & secondEditorReadback.Length.ToString() & " Zeichen). Das beweist keinen Schreibschutz. Bitte den Feldinhalt prüfen.")
                End If
            End If
            EnsureCurrent(stamp)
            ' From here CompleteClipboard restores normally; a failure of the right arrow key
            ' (&H27) that follows is ignored.
            _pasteConfirmed = True
            Try
                EnsureCurrent(stamp)
                QuickCryptNative.PressKey(&H27)
            Catch
            End Try
        Catch ex As Exception
            ' If the last readback copy is still on the clipboard, result is published over it
            ' again. Errors are swallowed so the original exception is the one reported.
            If _ownsCopy AndAlso QuickCryptClipboardService.IsCopiedText(_copiedSequence, _copiedProcess, _copiedText) Then
                Try
                    _privateMarker = QuickCryptClipboardService.PublishPrivateText(result, _copiedSequence, _privateSequence)
                    _privateText = result
                    _ownsPrivate = True
                    _ownsCopy = False
                Catch
                End Try
            End If
            ' Eine fehlgeschlagene Einfügeprüfung darf niemals als erledigter Zwischenablagen-Rückbau enden.
            Throw New InvalidOperationException("Die Einfügebestätigung ist fehlgeschlagen. Bitte den Feldinhalt prüfen; die ursprüngliche Zwischenablage wurde nicht zurückgespielt. " & ex.Message, ex)
        End Try
        ' Reached only after a confirmed paste, so the readback copy now owned takes the restore
        ' path.
        CompleteClipboard()
    End Function
End Class
End Namespace
