' Serialises writes to one profile file by holding a named mutex in the current session's local
' namespace, so two operations targeting the same path cannot write at the same time. The
' constructor derives the mutex name from the normalised path, waits up to ten seconds for
' ownership, and throws if it does not get it. Dispose releases the mutex, so a caller gets the
' guard through Acquire and holds it only around the write.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace Services
    ''' <summary>Serialisiert gleichzeitige Schreibvorgänge desselben Profils im gleichen Windows-Benutzerkontext.</summary>
    Public NotInheritable Class ProfileWriteGuard
        Implements IDisposable
        Private ReadOnly _mutex As Mutex
        Private _disposed As Boolean
        Private Sub New(path As String)
            ' Normalising to the full, upper-cased path makes relative and differently-cased
            ' spellings of the same file share one mutex.
            Dim normalizedPath = System.IO.Path.GetFullPath(path).ToUpperInvariant()
            Dim hash = SHA256.HashData(Encoding.UTF8.GetBytes(normalizedPath))
            ' Mutex-Namen sind begrenzt; das Profildateiformat wird nicht verändert.
            _mutex = New Mutex(False, "Local\HeimdallProfile_" & Convert.ToHexString(hash))
            Try
                ' If the wait times out, the IOException is caught by the bare Catch below, which
                ' disposes the handle before rethrowing, because the caller never receives the
                ' object.
                If Not _mutex.WaitOne(TimeSpan.FromSeconds(10)) Then
                    Throw New IOException("Das Profil wird von einem anderen Vorgang gespeichert.")
                End If
            Catch ex As AbandonedMutexException
                ' Ein abgestürzter Besitzer blockiert kein Profil dauerhaft; Windows übergibt den Mutex weiter.
            Catch
                _mutex.Dispose()
                Throw
            End Try
        End Sub

        Public Shared Function Acquire(path As String) As ProfileWriteGuard
            Return New ProfileWriteGuard(path)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Mutex ownership is thread-affine, so Dispose must run on the thread that acquired
            ' the guard; the flag prevents a second ReleaseMutex on a mutex this guard no longer
            ' owns.
            If Not _disposed Then
                _disposed = True
                _mutex.ReleaseMutex()
                _mutex.Dispose()
            End If
        End Sub
    End Class
End Namespace
