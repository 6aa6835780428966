Imports System.Threading

Namespace Core
''' <summary>
''' Captures the current login session. IsCurrent turns False once that session ends (logout,
''' timeout or profile change) or another one starts, so work begun before a modal dialog or an
''' await can tell that its profile is gone.
''' </summary>
Public NotInheritable Class QuickCryptSessionStamp
    ''' <summary>
    ''' Bumped on every SessionEnding and SessionStarted.
    ''' </summary>
    Private Shared _sessionCounter As Integer
    Private ReadOnly _counter As Integer

    Shared Sub New()
        AddHandler SessionManager.SessionEnding, Sub(reason) Interlocked.Increment(_sessionCounter)
        AddHandler SessionManager.SessionStarted, Sub() Interlocked.Increment(_sessionCounter)
    End Sub

    Public Sub New()
        _counter = Volatile.Read(_sessionCounter)
    End Sub

    Public Function IsCurrent() As Boolean
        Return SessionManager.IsLoggedIn AndAlso _counter = Volatile.Read(_sessionCounter)
    End Function
End Class
End Namespace
