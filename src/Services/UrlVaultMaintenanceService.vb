' Removes every deletion tombstone from a password-encrypted local URL vault file and reports the
' outcome in a result object. CleanupLocalTombstones checks its inputs, loads and decrypts the
' payload through UrlVaultFileService, and copies the file to a uniquely named backup. Only then
' does it clear the tombstones, bump the cleanup generation and save the file again with the same
' password. CreateCleanupBackupPath builds the backup name. The loaded payload is always passed to
' ClearSensitiveData when the method exits.
Imports System.Globalization
Imports System.IO
Imports WPFLernenUI.Heimdall.Models

Namespace Services
    Public NotInheritable Class UrlVaultMaintenanceService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the synchronous cleanup on the thread pool. Failures are caught inside and become a
        ''' result with Success False, so the task itself does not fault.
        ''' </summary>
        Public Shared Function CleanupLocalTombstonesAsync(localVaultFilePath As String, masterPasswordBytes As Byte()) As Task(Of UrlVaultMaintenanceResult)
            Return Task.Run(Function() CleanupLocalTombstones(localVaultFilePath, masterPasswordBytes))
        End Function

        ''' <summary>
        ''' Every exit returns a result rather than throwing. Success is False for a missing file,
        ''' an empty password, or a failed load or save. An exception's message is copied into
        ''' Message.
        ''' </summary>
        Public Shared Function CleanupLocalTombstones(localVaultFilePath As String, masterPasswordBytes As Byte()) As UrlVaultMaintenanceResult
            Dim result As New UrlVaultMaintenanceResult()
            Dim payload As UrlVaultPayload = Nothing
            Dim errorMessage As String = Nothing

            Try
                If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse Not File.Exists(localVaultFilePath) Then
                    result.Success = False
                    result.Message = "Lokale URL-Vault wurde nicht gefunden."
                    Return result
                End If

                If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                    result.Success = False
                    result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                    Return result
                End If

                If Not UrlVaultFileService.LoadVaultWithPassword(localVaultFilePath, masterPasswordBytes, payload, errorMessage) Then
                    result.Success = False
                    result.Message = "Lokale URL-Vault konnte nicht gelesen werden: " & errorMessage
                    Return result
                End If

                ' A payload loaded without a tombstone list gets an empty one, so the counts and
                ' Clear below never see Nothing.
                If payload.Tombstones Is Nothing Then
                    payload.Tombstones = New List(Of VaultItemTombstonePayload)()
                End If

                result.BeforeTombstoneCount = payload.Tombstones.Count
                ' A missing entry list counts as zero entries. Cleanup never touches entries, so
                ' this count is also the final one.
                result.FinalEntryCount = If(payload.Entries, New List(Of UrlItemPayload)()).Count

                ' With nothing to remove, the method returns success without creating a backup or
                ' rewriting the file.
                If payload.Tombstones.Count <= 0 Then
                    result.Success = True
                    result.Message = "Löschhistorie ist bereits leer."
                    Return result
                End If

                Dim backupPath As String = CreateCleanupBackupPath(localVaultFilePath)
                ' The copy happens before the payload changes, so the file as it was before
                ' cleanup stays on disk. With overwrite False, an existing backup file makes the
                ' copy throw, and the Catch block handles it.
                File.Copy(localVaultFilePath, backupPath, False)
                result.LocalBackupPath = backupPath

                Dim cleanupUtc As DateTime = DateTime.UtcNow
                payload.Tombstones.Clear()
                ' Each successful cleanup raises the generation by one, for example from 3 to 4.
                payload.CleanupGeneration += 1
                payload.LastCleanupUtc = cleanupUtc

                ' If saving fails, LocalBackupPath still points to the backup that was already
                ' made.
                If Not UrlVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, payload, errorMessage) Then
                    result.Success = False
                    result.Message = "Bereinigte lokale URL-Vault konnte nicht gespeichert werden: " & errorMessage
                    Return result
                End If

                result.Success = True
                ' All tombstones were cleared, so the number removed equals the count taken before
                ' cleanup.
                result.CleanedTombstoneCount = result.BeforeTombstoneCount
                result.AfterTombstoneCount = 0
                result.CleanupGeneration = payload.CleanupGeneration
                result.LastCleanupUtc = payload.LastCleanupUtc
                result.LocalChanged = True
                result.Message = "Löschhistorie bereinigt: " & result.CleanedTombstoneCount.ToString(CultureInfo.InvariantCulture) & " Einträge entfernt. Sicherung: " & result.LocalBackupPath
                Return result
            Catch ex As Exception
                result.Success = False
                result.Message = ex.Message
                Return result
            Finally
                ' This also runs on early returns, where payload may still be Nothing.
                UrlVaultFileService.ClearSensitiveData(payload)
            End Try
        End Function

        ''' <summary>
        ''' Places the backup beside the vault, falling back to the current directory, "UrlVault"
        ''' and ".huv" for empty parts. "data\main.huv" becomes
        ''' "data\main.cleanup-backup-&lt;stamp&gt;.huv". If that file exists, the method tries
        ''' "-1", then "-2", and so on.
        ''' </summary>
        Public Shared Function CreateCleanupBackupPath(localVaultFilePath As String) As String
            Dim folder As String = Path.GetDirectoryName(localVaultFilePath)

            If String.IsNullOrWhiteSpace(folder) Then
                folder = Environment.CurrentDirectory
            End If

            Dim nameWithoutExtension As String = Path.GetFileNameWithoutExtension(localVaultFilePath)

            If String.IsNullOrWhiteSpace(nameWithoutExtension) Then
                nameWithoutExtension = "UrlVault"
            End If

            Dim extension As String = Path.GetExtension(localVaultFilePath)

            If String.IsNullOrWhiteSpace(extension) Then
                extension = ".huv"
            End If

            ' The stamp uses local time to the second, while LastCleanupUtc uses UTC.
            Dim stamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            Dim candidate As String = Path.Combine(folder, nameWithoutExtension & ".cleanup-backup-" & stamp & extension)
            Dim counter As Integer = 1

            While File.Exists(candidate)
                candidate = Path.Combine(folder, nameWithoutExtension & ".cleanup-backup-" & stamp & "-" & counter.ToString(CultureInfo.InvariantCulture) & extension)
                counter += 1
            End While

            Return candidate
        End Function
    End Class

    ''' <summary>
    ''' Carries the outcome of a maintenance run. The local cleanup fills the success, count,
    ''' generation and backup fields. The online and vault-id properties keep their defaults there.
    ''' </summary>
    Public Class UrlVaultMaintenanceResult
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
        Public Property LastCleanupUtc As DateTime = DateTime.MinValue
        Public Property LocalBackupPath As String = String.Empty
        Public Property RemoteDisplayPath As String = String.Empty
        Public Property LocalVaultId As String = String.Empty
        Public Property OnlineVaultId As String = String.Empty
        Public Property IsVaultIdMismatch As Boolean
    End Class
End Namespace
