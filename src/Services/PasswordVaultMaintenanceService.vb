' Removes the deletion history (tombstones) from a local password vault file and reports the
' outcome in a result object. CleanupLocalTombstones checks the path and master password, loads
' the vault through PasswordVaultFileService, copies the file to a fresh backup path from
' CreateCleanupBackupPath, clears the tombstones, bumps the cleanup generation and saves with the
' same password. Failures of any kind come back as a result with Success False and a message,
' never as an exception. The decrypted payload is cleared in a Finally block on every path.
Imports System.Globalization
Imports System.IO
Imports WPFLernenUI.Heimdall.Models

Namespace Services

    ''' <summary>
    ''' Carries the outcome of a maintenance run; CleanupLocalTombstones fills only the local and
    ''' count fields, and the other fields keep their defaults.
    ''' </summary>
    Public Class PasswordVaultMaintenanceResult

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
        ''' Stays at the default Date value unless a cleanup was actually saved.
        ''' </summary>
        Public Property LastCleanupUtc As Date = Nothing

        Public Property LocalBackupPath As String = String.Empty
        Public Property RemoteDisplayPath As String = String.Empty

        Public Property LocalVaultId As String = String.Empty
        Public Property OnlineVaultId As String = String.Empty
        Public Property IsVaultIdMismatch As Boolean

    End Class

    ''' <summary>
    ''' Kapselt vorsichtige Wartungsaktionen für den Passwort-Tresor.
    ''' Die Service-Schicht enthält keine WPF-Abhängigkeiten; UI-Dialoge und Benutzerfragen bleiben in der View.
    ''' </summary>
    Public NotInheritable Class PasswordVaultMaintenanceService

        ''' <summary>
        ''' Only shared members exist, so the private constructor blocks instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the synchronous cleanup on the thread pool; the same byte array is read there, so
        ''' the caller must keep it intact until the task finishes.
        ''' </summary>
        Public Shared Function CleanupLocalTombstonesAsync(localVaultFilePath As String, masterPasswordBytes As Byte()) As Task(Of PasswordVaultMaintenanceResult)
            Return Task.Run(Function() CleanupLocalTombstones(localVaultFilePath, masterPasswordBytes))
        End Function

        Public Shared Function CleanupLocalTombstones(localVaultFilePath As String, masterPasswordBytes As Byte()) As PasswordVaultMaintenanceResult
            Dim result As New PasswordVaultMaintenanceResult()
            Dim payload As PasswordVaultPayload = Nothing
            Dim errorText As String = Nothing

            Try
                ' The checks run before any file is opened, so a missing file or empty password
                ' ends the run without a backup.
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

                If Not PasswordVaultFileService.LoadVaultWithPassword(localVaultFilePath, masterPasswordBytes, payload, errorText) Then
                    result.Success = False
                    result.Message = "Lokale Vault-Datei konnte nicht gelesen werden: " & errorText
                    Return result
                End If

                ' A vault without a tombstone list is treated as having an empty one.
                If payload.Tombstones Is Nothing Then
                    payload.Tombstones = New List(Of VaultItemTombstonePayload)()
                End If

                result.BeforeTombstoneCount = payload.Tombstones.Count
                ' Entries are never changed by the cleanup, so the count taken here is also the
                ' final count; a missing list counts as zero.
                result.FinalEntryCount = If(payload.Entries, New List(Of VaultItemPayload)()).Count

                ' Nothing to clean means no backup and no save, and LocalChanged stays False.
                If payload.Tombstones.Count <= 0 Then
                    result.Success = True
                    result.Message = "Löschhistorie ist bereits leer."
                    Return result
                End If

                Dim backupPath As String = CreateCleanupBackupPath(localVaultFilePath)
                ' The backup is taken before any change; overwrite is False, so a path that
                ' already exists throws and the Catch turns it into a failed result.
                File.Copy(localVaultFilePath, backupPath, False)
                result.LocalBackupPath = backupPath

                Dim cleanupUtc As Date = DateTime.UtcNow
                payload.Tombstones.Clear()
                ' The generation grows by one per saved cleanup, for example from 4 to 5.
                payload.CleanupGeneration += 1
                payload.LastCleanupUtc = cleanupUtc

                errorText = Nothing
                ' If saving fails the backup file stays on disk and its path is already set on the
                ' result.
                If Not PasswordVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, payload, errorText) Then
                    result.Success = False
                    result.Message = "Bereinigte lokale Vault-Datei konnte nicht gespeichert werden: " & errorText
                    Return result
                End If

                result.Success = True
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
                ' Runs on every return, including the early ones where payload is still Nothing.
                PasswordVaultFileService.ClearSensitiveData(payload)
            End Try
        End Function

        ''' <summary>
        ''' Builds a backup name next to the vault, for example vault.hpv gives
        ''' vault.cleanup-backup-&lt;stamp&gt;.hpv, then -1, -2 and so on if taken.
        ''' </summary>
        Public Shared Function CreateCleanupBackupPath(localVaultFilePath As String) As String
            Dim directory As String = Path.GetDirectoryName(localVaultFilePath)
            ' A bare file name has no directory part, so the current directory is used.
            If String.IsNullOrWhiteSpace(directory) Then
                directory = Environment.CurrentDirectory
            End If

            Dim baseName As String = Path.GetFileNameWithoutExtension(localVaultFilePath)
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "PasswordVault"
            End If

            Dim extension As String = Path.GetExtension(localVaultFilePath)
            If String.IsNullOrWhiteSpace(extension) Then
                extension = ".hpv"
            End If

            ' The stamp uses local time to the second, so two cleanups in the same second share it
            ' and the loop below appends a counter.
            Dim stamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            Dim backupPath As String = Path.Combine(directory, baseName & ".cleanup-backup-" & stamp & extension)
            Dim counter As Integer = 1
            While File.Exists(backupPath)
                backupPath = Path.Combine(directory, baseName & ".cleanup-backup-" & stamp & "-" & counter.ToString(CultureInfo.InvariantCulture) & extension)
                counter += 1
            End While

            Return backupPath
        End Function

    End Class

End Namespace
