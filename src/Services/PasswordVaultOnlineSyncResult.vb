' Holds the outcome of online password-vault operations as plain property bags in a three-level
' inheritance chain. The ensure result carries success flags and a message, the analysis result
' adds vault IDs and local-versus-online counts, and the sync result adds change flags and final
' counts. Because each level inherits the one before, a sync result can be passed wherever an
' ensure or analysis result is expected. String properties start as String.Empty rather than
' Nothing.
Namespace Services
Public Class PasswordVaultOnlineEnsureResult
    Public Property Success As Boolean
    Public Property ExistsAlready As Boolean
    Public Property Created As Boolean
    Public Property RemoteDisplayPath As String = String.Empty
    Public Property Message As String = String.Empty
End Class


Public Class PasswordVaultOnlineAnalysisResult
    Inherits PasswordVaultOnlineEnsureResult

    ' Eindeutige ID der Passwortbank, lokal und online.
    ' Verhindert, dass beim Upload versehentlich die falsche Datei überschrieben wird.
    Public Property LocalVaultId As String = String.Empty
    Public Property OnlineVaultId As String = String.Empty
    ''' <summary>
    ''' A stored flag that is not computed from LocalVaultId and OnlineVaultId, so it holds whatever
    ''' the filling code sets.
    ''' </summary>
    Public Property IsVaultIdMismatch As Boolean

    Public Property LocalEntryCount As Integer
    Public Property OnlineEntryCount As Integer
    Public Property LocalTombstoneCount As Integer
    Public Property OnlineTombstoneCount As Integer

    ''' <summary>
    ''' These are per-entry comparison counts between the local and online copies, and an unset
    ''' Integer reads as zero.
    ''' </summary>
    Public Property LocalOnlyEntryCount As Integer
    Public Property OnlineOnlyEntryCount As Integer
    Public Property LocalNewerEntryCount As Integer
    Public Property OnlineNewerEntryCount As Integer
    Public Property SameTimestampEntryCount As Integer
    Public Property LocalTombstoneBeatsOnlineEntryCount As Integer
    Public Property OnlineTombstoneBeatsLocalEntryCount As Integer

    Public Property LocalOnlyTombstoneCount As Integer
    Public Property OnlineOnlyTombstoneCount As Integer
    Public Property BothTombstoneCount As Integer

    Public Property LocalEntryAndTombstoneSameIdCount As Integer
    Public Property OnlineEntryAndTombstoneSameIdCount As Integer
End Class


Public Class PasswordVaultOnlineSyncResult
    Inherits PasswordVaultOnlineAnalysisResult

    Public Property LocalChanged As Boolean
    Public Property OnlineChanged As Boolean
    Public Property OnlineUploadRequired As Boolean
    Public Property OnlineUploaded As Boolean
    Public Property AdoptedOnlineAsLocal As Boolean
    Public Property LocalBackupPath As String = String.Empty

    Public Property FinalLocalEntryCount As Integer
    Public Property FinalLocalTombstoneCount As Integer

    Public Property LocalNewerTombstoneCount As Integer
    Public Property OnlineNewerTombstoneCount As Integer

    ''' <summary>
    ''' The area and category counts mirror the entry counts above, split into only-on-one-side and
    ''' newer-on-one-side.
    ''' </summary>
    Public Property LocalOnlyAreaCount As Integer
    Public Property OnlineOnlyAreaCount As Integer
    Public Property LocalNewerAreaCount As Integer
    Public Property OnlineNewerAreaCount As Integer
    Public Property LocalOnlyCategoryCount As Integer
    Public Property OnlineOnlyCategoryCount As Integer
    Public Property LocalNewerCategoryCount As Integer
    Public Property OnlineNewerCategoryCount As Integer
    Public Property OnlineStructureUpdateCount As Integer
End Class
End Namespace
