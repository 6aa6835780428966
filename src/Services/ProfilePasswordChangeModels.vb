' Plain holders for the stages of a profile password change, with no behaviour of their own: a
' preflight result, a prepare result holding one prepared candidate per vault, and a commit
' result. String properties start as String.Empty and list properties start as new empty lists, so
' a new object returns no Nothing from them until a caller assigns one. Booleans start False and
' counts start at 0.
Namespace Services
Public NotInheritable Class ProfilePasswordChangePreflightResult
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
    ''' <summary>
    ''' Unlike the string and list properties, Inventory has no initializer and stays Nothing until
    ''' it is assigned.
    ''' </summary>
    Public Property Inventory As ProfilePasswordChangeInventory
    Public Property ProfileOnly As Boolean
    ''' <summary>
    ''' The auto-property initializer builds a separate list for each instance, so callers can add
    ''' results without creating the list first.
    ''' </summary>
    Public Property VaultResults As New List(Of ProfilePasswordChangeVaultPreflightResult)
End Class

Public NotInheritable Class ProfilePasswordChangePreparedVaultCandidate
    Public Property Kind As ProfilePasswordChangeVaultKind
    Public Property DisplayName As String = String.Empty
    Public Property VaultId As String = String.Empty
    Public Property SourceLocalFilePath As String = String.Empty
    Public Property LocalCandidateFilePath As String = String.Empty
    Public Property LocalRenameFilePath As String = String.Empty
    ''' <summary>
    ''' Local and online copies each keep their own prepared and committed flags, and the online
    ''' side adds a separate flag for its rename file.
    ''' </summary>
    Public Property LocalPrepared As Boolean
    Public Property LocalCommitted As Boolean
    Public Property OnlineRequired As Boolean
    Public Property SourceOnlineFileName As String = String.Empty
    Public Property OnlineCandidateFileName As String = String.Empty
    Public Property OnlineRenameFileName As String = String.Empty
    Public Property RemoteCandidateDisplayPath As String = String.Empty
    Public Property OnlinePrepared As Boolean
    Public Property OnlineRenamePrepared As Boolean
    Public Property OnlineCommitted As Boolean
End Class

Public NotInheritable Class ProfilePasswordChangePrepareResult
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
    Public Property TransactionId As String = String.Empty
    Public Property ProfileOnly As Boolean
    Public Property ProfilePath As String = String.Empty
    Public Property ProfileId As String = String.Empty
    Public Property ProfileCandidateFilePath As String = String.Empty
    Public Property ProfileRenameFilePath As String = String.Empty
    Public Property ProfileCleanupFilePath As String = String.Empty
    Public Property ProfileOnlyMarkerFilePath As String = String.Empty
    Public Property ProfilePrepared As Boolean
    Public Property ProfileCommitted As Boolean
    Public Property RemovedUsbSlotCount As Integer
    Public Property RemovedDeviceSlotCount As Integer
    ''' <summary>
    ''' The key-id lists are built per instance and start empty, just like the slot counts above
    ''' them start at 0.
    ''' </summary>
    Public Property RetiredUsbKeyIds As New List(Of String)
    Public Property RetiredDeviceKeyIds As New List(Of String)
    Public Property VaultCandidates As New List(Of ProfilePasswordChangePreparedVaultCandidate)
End Class

Public NotInheritable Class ProfilePasswordChangeCommitResult
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
    Public Property RecoveryRequired As Boolean
    Public Property ProfileCommitted As Boolean
    Public Property LocalVaultsCommitted As Integer
    Public Property OnlineVaultsCommitted As Integer
    Public Property SessionUpdated As Boolean
    Public Property DeletedUsbKeyFiles As Integer
    Public Property DeletedDeviceKeyFiles As Integer
    Public Property CleanupPending As Boolean
    Public Property CleanupMarkerFilePath As String = String.Empty
    ''' <summary>
    ''' Starts as an empty list for each instance, so warnings can be added without a null check.
    ''' </summary>
    Public Property Warnings As New List(Of String)
End Class
End Namespace
