' Three plain result classes form an inheritance chain, so a sync result also carries every
' analysis field, and an analysis result every ensure field. They hold only auto-implemented
' properties with no logic. Strings start as empty rather than Nothing, and numbers and flags
' start at zero and False, so a result filled in only part way still reads without null checks.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports WPFLernenUI.Heimdall.Notes

Namespace Services
    ''' <summary>
    ''' Each flag is set on its own; nothing here keeps ExistsAlready and Created from both being
    ''' True or ties either of them to Success.
    ''' </summary>
    Public Class NotesVaultOnlineEnsureResult
        Public Property Success As Boolean
        Public Property ExistsAlready As Boolean
        Public Property Created As Boolean
        Public Property RemoteDisplayPath As String = String.Empty
        Public Property Message As String = String.Empty
    End Class

    ''' <summary>
    ''' Counts are plain Integers with no checks, so nothing forces the per-category counts to add
    ''' up to LocalEntryCount or OnlineEntryCount.
    ''' </summary>
    Public Class NotesVaultOnlineAnalysisResult
        Inherits NotesVaultOnlineEnsureResult

        Public Property LocalVaultId As String = String.Empty
        Public Property OnlineVaultId As String = String.Empty
        ''' <summary>
        ''' Stored, not computed from the two ids, so it stays False unless set, even when the ids
        ''' differ.
        ''' </summary>
        Public Property IsVaultIdMismatch As Boolean

        Public Property LocalEntryCount As Integer
        Public Property OnlineEntryCount As Integer
        Public Property LocalTombstoneCount As Integer
        Public Property OnlineTombstoneCount As Integer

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

    ''' <summary>
    ''' One object reports both the comparison counts and what the sync changed.
    ''' </summary>
    Public Class NotesVaultOnlineSyncResult
        Inherits NotesVaultOnlineAnalysisResult

        Public Property LocalChanged As Boolean
        Public Property OnlineChanged As Boolean
        Public Property OnlineUploadRequired As Boolean
        Public Property OnlineUploaded As Boolean
        Public Property AdoptedOnlineAsLocal As Boolean
        Public Property LocalBackupPath As String = String.Empty

        ''' <summary>
        ''' These sit beside the inherited LocalEntryCount and LocalTombstoneCount, so before and
        ''' after counts can be compared on one object.
        ''' </summary>
        Public Property FinalLocalEntryCount As Integer
        Public Property FinalLocalTombstoneCount As Integer

        Public Property LocalNewerTombstoneCount As Integer
        Public Property OnlineNewerTombstoneCount As Integer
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
