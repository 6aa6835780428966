' Holds what is needed to recover an interrupted profile password change: a Required flag, a Mode
' that defaults to None, and the transaction id and profile file paths, which all start as
' String.Empty.
Namespace Services

Public NotInheritable Class ProfilePasswordChangeRecoveryInfo
    Public Property Required As Boolean
    Public Property Mode As ProfilePasswordChangeRecoveryMode = ProfilePasswordChangeRecoveryMode.None
    Public Property TransactionId As String = String.Empty
    Public Property ProfilePath As String = String.Empty
    Public Property ProfileCandidateFilePath As String = String.Empty
    Public Property ProfileRenameFilePath As String = String.Empty
    Public Property ProfileRecoverFilePath As String = String.Empty
    Public Property ProfileCleanupFilePath As String = String.Empty
    Public Property ProfileOnly As Boolean
    Public Property ProfileOnlyMarkerFilePath As String = String.Empty
End Class
End Namespace
