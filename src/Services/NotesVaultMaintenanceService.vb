' Removes the deletion history (tombstones) from a password-protected local notes vault. The vault
' is decrypted through NotesVaultFileService, its tombstone list is emptied, a cleanup generation
' counter and timestamp are advanced, and the file is saved again with the same password. A copy
' of the unchanged file is written beside it before any change, and that path goes into the
' result. Failures and exceptions come back as a NotesVaultMaintenanceResult rather than being
' thrown, and the payload is passed to ClearSensitiveData on every exit.
Imports System.Globalization
Imports System.IO
Imports WPFLernenUI.Heimdall.Models

Namespace Services

    ''' <summary>
    ''' The private constructor leaves only shared members, so the class cannot be instantiated from
    ''' outside.
    ''' </summary>
    Public NotInheritable Class NotesVaultMaintenanceService

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the synchronous cleanup on a thread-pool thread so a UI caller can await it. The
        ''' same byte array is used, so the caller must not clear it before the task completes.
        ''' </summary>
        Public Shared Function CleanupLocalTombstonesAsync(localVaultFilePath As String,
                                                           masterPasswordBytes As Byte()) As Task(Of NotesVaultMaintenanceResult)
            Return Task.Run(Function() CleanupLocalTombstones(localVaultFilePath, masterPasswordBytes))
        End Function

        Public Shared Function CleanupLocalTombstones(localVaultFilePath As String,
                                                      masterPasswordBytes As Byte()) As NotesVaultMaintenanceResult
            Dim result As New NotesVaultMaintenanceResult()
            ' Starts as Nothing so the Finally block can run even when loading never produced a
            ' payload.
            Dim payload As NotesVaultPayload = Nothing
            Dim errorMessage As String = Nothing

            Try
                ' A missing path or file fails here, before any backup is created.
                If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse Not File.Exists(localVaultFilePath) Then
                    result.Success = False
                    result.Message = "Lokale Vault-Datei wurde nicht gefunden."
                    Return result
                End If

                If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                    result.Success = False
                    result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                    Return result
                End If

                If Not NotesVaultFileService.LoadVaultWithPassword(localVaultFilePath,
                                                                  masterPasswordBytes,
                                                                  payload,
                                                                  errorMessage) Then
                    result.Success = False
                    result.Message = "Lokale Vault-Datei konnte nicht gelesen werden: " & errorMessage
                    Return result
                End If

                ' A vault saved without a tombstone list gets an empty one, so the counts below
                ' are never read from Nothing.
                If payload.Tombstones Is Nothing Then
                    payload.Tombstones = New List(Of VaultItemTombstonePayload)()
                End If

                result.BeforeTombstoneCount = payload.Tombstones.Count
                ' The cleanup leaves entries untouched, so this count is also the final one. A
                ' missing list counts as zero.
                result.FinalEntryCount = If(payload.Entries, New List(Of NoteItemPayload)()).Count

                ' An empty history succeeds with LocalChanged left False and writes no backup, so
                ' a second run right after a cleanup adds no new backup file.
                If payload.Tombstones.Count <= 0 Then
                    result.Success = True
                    result.Message = "Löschhistorie ist bereits leer."
                    Return result
                End If

                ' The backup is copied before the payload changes. Overwrite is False, and
                ' CreateCleanupBackupPath returns a name that did not exist when it checked. If
                ' the later save fails, the backup stays on disk and its path is still in the
                ' result.
                Dim backupPath As String = CreateCleanupBackupPath(localVaultFilePath)
                File.Copy(localVaultFilePath, backupPath, False)
                result.LocalBackupPath = backupPath

                Dim cleanupTimeUtc As DateTime = DateTime.UtcNow
                payload.Tombstones.Clear()
                ' Counts completed cleanups: a vault at 3 is saved with 4, and that value is
                ' reported back.
                payload.CleanupGeneration += 1
                payload.LastCleanupUtc = cleanupTimeUtc

                ' Reset so text from the load step cannot appear in the save-failure message.
                errorMessage = Nothing
                If Not NotesVaultFileService.SaveVaultWithPassword(localVaultFilePath,
                                                                  masterPasswordBytes,
                                                                  payload,
                                                                  errorMessage) Then
                    result.Success = False
                    result.Message = "Bereinigte lokale Vault-Datei konnte nicht gespeichert werden: " & errorMessage
                    Return result
                End If

                result.Success = True
                ' Every tombstone was removed, so 7 before gives 7 cleaned and 0 after.
                result.CleanedTombstoneCount = result.BeforeTombstoneCount
                result.AfterTombstoneCount = 0
                result.CleanupGeneration = payload.CleanupGeneration
                result.LastCleanupUtc = payload.LastCleanupUtc
                result.LocalChanged = True
                result.Message = "Löschhistorie bereinigt: " &
                                 result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) &
                                 " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                Return result
            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message
                Return result
            Finally
                ' Runs on every return path, including the early ones before any payload was
                ' loaded.
                NotesVaultFileService.ClearSensitiveData(payload)
            End Try
        End Function

        ''' <summary>
        ''' Builds a backup name from the vault's folder, base name and extension, plus a local-time
        ''' token to the second. Missing parts fall back to the working directory, "NotesVault" and
        ''' ".hnv". For notes.hnv this gives notes.cleanup-backup-&lt;token&gt;.hnv, and if that
        ''' exists, notes.cleanup-backup-&lt;token&gt;-1.hnv, then -2 and so on.
        ''' </summary>
        Public Shared Function CreateCleanupBackupPath(localVaultFilePath As String) As String
            Dim directory As String = Path.GetDirectoryName(localVaultFilePath)
            If String.IsNullOrWhiteSpace(directory) Then
                directory = Environment.CurrentDirectory
            End If

            Dim baseName As String = Path.GetFileNameWithoutExtension(localVaultFilePath)
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "NotesVault"
            End If

            Dim extension As String = Path.GetExtension(localVaultFilePath)
            If String.IsNullOrWhiteSpace(extension) Then
                extension = ".hnv"
            End If

            Dim timeToken As String = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            Dim candidate As String = Path.Combine(directory, baseName & ".cleanup-backup-" & timeToken & extension)
            Dim counter As Integer = 1

            ' Numbered suffixes are tried in ascending order until a name is free.
            While File.Exists(candidate)
                candidate = Path.Combine(directory,
                                         baseName & ".cleanup-backup-" & timeToken & "-" &
                                         counter.ToString(CultureInfo.InvariantCulture) & extension)
                counter += 1
            End While

            Return candidate
        End Function

    End Class

    ''' <summary>
    ''' Outcome of a maintenance run. CleanupLocalTombstones sets none of the online or vault-id
    ''' fields, so they keep their defaults there.
    ''' </summary>
    Public Class NotesVaultMaintenanceResult

        Public Property Success As Boolean

        Public Property Message As String = String.Empty

        Public Property LocalChanged As Boolean

        Public Property OnlineChanged As Boolean

        Public Property OnlineUploadRequired As Boolean

        Public Property OnlineUploaded As Boolean

        Public Property BeforeTombstoneCount As Integer

        Public Property AfterTombstoneCount As Integer

        Public Property CleanedTombstoneCount As Integer

        Public Property FinalEntryCount As Integer

        Public Property CleanupGeneration As Long

        ''' <summary>
        ''' MinValue means no cleanup time was reported, as on any failure or when the history was
        ''' already empty.
        ''' </summary>
        Public Property LastCleanupUtc As DateTime = DateTime.MinValue

        Public Property LocalBackupPath As String = String.Empty

        Public Property RemoteDisplayPath As String = String.Empty

        Public Property LocalVaultId As String = String.Empty

        Public Property OnlineVaultId As String = String.Empty

        Public Property IsVaultIdMismatch As Boolean

    End Class

End Namespace
