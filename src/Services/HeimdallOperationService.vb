' Keeps a process-wide registry of critical operations that are running, so other code can ask
' whether any is active. BeginCriticalOperation adds an entry under a new Guid and returns a
' token. Disposing the token removes that entry. Both changes raise OperationsChanged outside the
' lock, and exceptions from handlers are swallowed.
Imports System.Threading

Namespace Services

    Public NotInheritable Class HeimdallOperationService

        Private Sub New()
        End Sub

        Private Shared ReadOnly Gate As New Object()
        Private Shared ReadOnly Operations As New Dictionary(Of Guid, HeimdallOperationKind)()
        Public Shared Event OperationsChanged()

        ''' <summary>
        ''' True while at least one returned token has not yet been disposed.
        ''' </summary>
        Public Shared ReadOnly Property IsCriticalOperationActive As Boolean
            Get
                SyncLock Gate
                    Return Operations.Count > 0
                End SyncLock
            End Get
        End Property

        Public Shared Function BeginCriticalOperation(kind As HeimdallOperationKind) As IDisposable
            Dim id = Guid.NewGuid()

            SyncLock Gate
                Operations.Add(id, kind)
            End SyncLock

            NotifyChanged()

            Return New OperationToken(id)
        End Function

        Private Shared Sub NotifyChanged()
            Try
                RaiseEvent OperationsChanged()
            Catch ex As Exception
            End Try
        End Sub

        Private NotInheritable Class OperationToken
            Implements IDisposable

            Private ReadOnly _id As Guid
            Private _disposed As Integer

            Public Sub New(id As Guid)
                _id = id
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' The atomic exchange lets only the first Dispose call remove the entry and raise
                ' the event, even when several threads dispose at once.
                If Interlocked.Exchange(_disposed, 1) <> 0 Then
                    Return
                End If

                SyncLock Gate
                    Operations.Remove(_id)
                End SyncLock

                NotifyChanged()
            End Sub

        End Class

    End Class

End Namespace
