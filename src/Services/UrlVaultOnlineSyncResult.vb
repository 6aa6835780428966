' Plain data holders for the outcome of an online vault operation. The base class carries success,
' existence and creation flags, a remote path and a message. The derived class adds vault ids,
' entry and tombstone counts, change and upload flags, a backup path and final counts.
Namespace Services
    Public Class UrlVaultOnlineEnsureResult
        Public Property Success As Boolean
        Public Property ExistsAlready As Boolean
        Public Property Created As Boolean
        Public Property RemoteDisplayPath As String = String.Empty
        Public Property Message As String = String.Empty
    End Class

    ''' <summary>
    ''' Inherits every base property, so one instance can be passed wherever an ensure result is
    ''' expected.
    ''' </summary>
    Public Class UrlVaultOnlineSyncResult
        Inherits UrlVaultOnlineEnsureResult

        Public Property LocalVaultId As String = String.Empty
        Public Property OnlineVaultId As String = String.Empty

        Public Property IsVaultIdMismatch As Boolean

        Public Property LocalEntryCount As Integer
        Public Property OnlineEntryCount As Integer

        Public Property LocalTombstoneCount As Integer
        Public Property OnlineTombstoneCount As Integer

        Public Property LocalChanged As Boolean
        Public Property OnlineChanged As Boolean

        Public Property OnlineUploadRequired As Boolean
        Public Property OnlineUploaded As Boolean
        Public Property AdoptedOnlineAsLocal As Boolean

        Public Property LocalBackupPath As String = String.Empty

        Public Property FinalLocalEntryCount As Integer
        Public Property FinalLocalTombstoneCount As Integer
    End Class
End Namespace
