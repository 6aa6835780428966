' Runs the first-start setup: it decides whether the setup wizard should appear, records a
' Declined or Completed status in a small JSON file under local application data, and creates a
' profile plus three linked vault files as one all-or-nothing step. TryCreate validates every
' input before writing anything, builds the vaults and the profile in staging locations, then
' moves them into place and records Completed last. Any failure after staging deletes the files
' already moved, and Finally always removes staging leftovers and zeroes the key bytes.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core

Namespace Services
Public NotInheritable Class FirstRunSetupService

    ''' <summary>
    ''' Shared by ShouldShowWizard and SaveWizardState; its folder is created on the first save.
    ''' </summary>
    Private Shared ReadOnly WizardStatePath As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "Heimdall", "heimdall-first-run.json")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prüft, ob der Einrichtungsassistent beim Start angezeigt werden soll.
    ''' </summary>
    ''' <returns>True, wenn der Wizard noch nicht abgeschlossen oder abgelehnt wurde.</returns>
    Public Shared Function ShouldShowWizard() As Boolean
        ' File access, permission and JSON format errors all count as "not yet decided", so the
        ' wizard shows again instead of blocking start-up; other exception types propagate.
        Try
            If Not IO.File.Exists(WizardStatePath) Then Return True
            Dim state = JsonSerializer.Deserialize(Of WizardState)(IO.File.ReadAllText(WizardStatePath))
            If state Is Nothing Then Return True
            ' Status is compared case-insensitively; a file without a Status field keeps the
            ' WizardState default "Pending" and therefore shows the wizard.
            Return Not String.Equals(state.Status, "Completed", StringComparison.OrdinalIgnoreCase) _
               AndAlso Not String.Equals(state.Status, "Declined", StringComparison.OrdinalIgnoreCase)
        Catch ex As IO.IOException
            Return True
        Catch ex As UnauthorizedAccessException
            Return True
        Catch ex As JsonException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Speichert die Ablehnung des Wizards, damit er beim nächsten Start nicht erneut erscheint.
    ''' </summary>
    Public Shared Sub DismissWizard()
        SaveWizardState("Declined")
    End Sub

    Private Shared Sub SaveWizardState(status As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(WizardStatePath))
        ' A fresh GUID per call gives each write its own temp file, and CreateNew fails rather
        ' than overwrite one that already exists.
        Dim tempPath = WizardStatePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Dim state As New WizardState With {.Status = status, .UpdatedAtUtc = DateTime.UtcNow}
            Dim json = JsonSerializer.Serialize(state)

            Using stream As New IO.FileStream(tempPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                Dim bytes = New UTF8Encoding(False).GetBytes(json)
                stream.Write(bytes, 0, bytes.Length)
                ' Flush(True) pushes the bytes to disk before the rename, so the state file holds
                ' either the old content or the complete new content.
                stream.Flush(True)
            End Using

            If IO.File.Exists(WizardStatePath) Then
                ' Replace needs an existing target, hence the branch; Move handles the very first
                ' write.
                IO.File.Replace(tempPath, WizardStatePath, Nothing)
            Else
                IO.File.Move(tempPath, WizardStatePath)
            End If
        Finally
            ' The temp file still exists only when Replace or Move failed or was never reached;
            ' the error itself still propagates to the caller.
            If IO.File.Exists(tempPath) Then IO.File.Delete(tempPath)
        End Try
    End Sub

    ''' <summary>
    ''' Erstellt ein neues Profil mit drei verknüpften Tresoren in einer Transaktion.
    ''' Bei einem Fehler wird alles zurückgerollt, sodass keine Halbdateien zurückbleiben.
    ''' </summary>
    ''' <param name="profileName">Gewünschter Profilname.</param>
    ''' <param name="password">Gemeinsames Passwort für Profil und alle drei Tresore.</param>
    ''' <param name="localStoragePath">Wählbarer Basisordner; Tresore werden in diesem Ordner abgelegt.</param>
    ''' <param name="vaultBaseName">Leserlicher Basisname für alle drei Tresor-Dateien.</param>
    ''' <param name="failureReason">Enthält bei Fehlern einen Nutzerhinweis.</param>
    ''' <returns>True bei Erfolg; False bei Eingabefehler oder Laufzeitfehler (mit failureReason-Hinweis).</returns>
    Public Shared Function TryCreate(profileName As String, password As String, localStoragePath As String, vaultBaseName As String, ByRef failureReason As String) As Boolean
        failureReason = Nothing

        ' The name is trimmed before the file name is built; an empty result from
        ' BuildProfileFileName counts as an invalid name.
        Dim normalizedProfileName = If(profileName, "").Trim()
        Dim normalizedProfileFileName = ProfileFileService.BuildProfileFileName(normalizedProfileName)
        If String.IsNullOrWhiteSpace(normalizedProfileFileName) Then
            failureReason = "Bitte einen gültigen Profilnamen eingeben."
            Return False
        End If
        If String.IsNullOrWhiteSpace(password) Then
            failureReason = "Bitte ein Profilpasswort eingeben."
            Return False
        End If
        Dim normalizedVaultBaseName = If(vaultBaseName, "").Trim()
        ' Accepts 1 to 80 letters, digits, underscores, spaces and hyphens: "Mein Tresor_1"
        ' passes, while "a/b" or an 81-character name fails.
        If Not Text.RegularExpressions.Regex.IsMatch(normalizedVaultBaseName, "\A[\p{L}\p{N}_ -]{1,80}\z") _
           OrElse normalizedVaultBaseName.EndsWith(".", StringComparison.Ordinal) Then
            failureReason = "Der Tresorname darf Buchstaben, Zahlen, Leerzeichen, Bindestriche und Unterstriche enthalten (maximal 80 Zeichen)."
            Return False
        End If
        If String.IsNullOrWhiteSpace(localStoragePath) OrElse Not IO.Directory.Exists(localStoragePath) Then
            failureReason = "Bitte einen vorhandenen lokalen Speicherordner auswählen."
            Return False
        End If

        Dim profilesDir = HeimdallPaths.ProfilesDirectory
        Dim profilePath = IO.Path.Combine(profilesDir, normalizedProfileFileName)
        Dim storageRoot As String
        Try
            storageRoot = IO.Path.GetFullPath(localStoragePath)
        Catch ex As ArgumentException
            failureReason = "Der gewählte Speicherpfad ist ungültig."
            Return False
        Catch ex As NotSupportedException
            failureReason = "Der gewählte Speicherpfad ist ungültig."
            Return False
        Catch ex As IO.PathTooLongException
            failureReason = "Der gewählte Speicherpfad ist ungültig."
            Return False
        End Try
        Dim finalVaultFiles = {
            IO.Path.Combine(storageRoot, normalizedVaultBaseName & ".hpv"),
            IO.Path.Combine(storageRoot, normalizedVaultBaseName & ".hnv"),
            IO.Path.Combine(storageRoot, normalizedVaultBaseName & ".huv")
        }
        ' Refuses when any of the four target files exists, so nothing already present is
        ' overwritten.
        If IO.File.Exists(profilePath) OrElse finalVaultFiles.Any(Function(p) IO.File.Exists(p)) Then
            failureReason = "Ein Profil oder Tresor mit diesem Namen existiert bereits. Vorhandene Dateien werden nicht ersetzt."
            Return False
        End If

        Dim key As Byte() = Nothing
        Dim stagingDirectory As String = Nothing
        Dim stagingProfilePath As String = Nothing
        Dim createdFiles As New List(Of String)

        Try
            IO.Directory.CreateDirectory(profilesDir)
            ' The staging folder lies inside the storage root, so the final Move stays on the same
            ' volume; the profile is staged in the profiles folder for the same reason.
            stagingDirectory = IO.Path.Combine(storageRoot, ".heimdall-setup-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(stagingDirectory)
            stagingProfilePath = IO.Path.Combine(profilesDir, ".heimdall-setup-" & Guid.NewGuid().ToString("N") & ".hpf")

            ' The password's UTF-8 bytes are the key for all three vaults and the profile; the
            ' array is zeroed in Finally whatever the outcome.
            key = Encoding.UTF8.GetBytes(password)
            Dim passwordVaultId = Guid.NewGuid().ToString("D")
            Dim notesVaultId = Guid.NewGuid().ToString("D")
            Dim urlVaultId = Guid.NewGuid().ToString("D")

            Dim vaultError As String = Nothing
            Dim passwordPayload As Models.PasswordVaultPayload = Nothing
            Dim notesPayload As Models.NotesVaultPayload = Nothing
            Dim urlPayload As Models.UrlVaultPayload = Nothing
            ' Each vault service reports failure through a Boolean and vaultError; turning that
            ' into an IOException routes it to the shared rollback in Catch.
            If Not PasswordVaultFileService.CreateNewVaultFile(IO.Path.Combine(stagingDirectory, normalizedVaultBaseName & ".hpv"), passwordVaultId, key, passwordPayload, vaultError) Then
                Throw New IO.IOException("Passwort-Tresor: " & vaultError)
            End If
            If Not NotesVaultFileService.CreateNewVaultFile(IO.Path.Combine(stagingDirectory, normalizedVaultBaseName & ".hnv"), notesVaultId, key, notesPayload, vaultError) Then
                Throw New IO.IOException("Notizen-Tresor: " & vaultError)
            End If
            If Not UrlVaultFileService.CreateNewVaultFile(IO.Path.Combine(stagingDirectory, normalizedVaultBaseName & ".huv"), urlVaultId, key, urlPayload, vaultError) Then
                Throw New IO.IOException("URL-Tresor: " & vaultError)
            End If

            ProfileFileService.CreateNewProfileFileWithVaultSettings(profileName.Trim(), Nothing, key,
                                                                      stagingProfilePath, storageRoot, normalizedVaultBaseName,
                                                                      passwordVaultId, notesVaultId, urlVaultId)

            ' Vaults are moved first and the profile last, so a profile file appears only once all
            ' three vaults are in place; each moved path is recorded for rollback.
            For vaultIndex = 0 To finalVaultFiles.Length - 1
                IO.File.Move(IO.Path.Combine(stagingDirectory, IO.Path.GetFileName(finalVaultFiles(vaultIndex))), finalVaultFiles(vaultIndex))
                createdFiles.Add(finalVaultFiles(vaultIndex))
            Next
            IO.File.Move(stagingProfilePath, profilePath)
            createdFiles.Add(profilePath)
            ' Recording Completed sits inside Try, so a failure to write the state file also rolls
            ' back the new profile and vaults.
            SaveWizardState("Completed")
            Return True
        Catch ex As Exception
            Dim cleanupIncomplete = False
            ' Deletes only files already moved to their final places, newest first; files still in
            ' staging are removed by Finally.
            For index = createdFiles.Count - 1 To 0 Step -1
                Try
                    IO.File.Delete(createdFiles(index))
                Catch
                    cleanupIncomplete = True
                End Try
            Next
            failureReason = "Die Einrichtung konnte nicht abgeschlossen werden: " & ex.Message
            If cleanupIncomplete Then
                failureReason &= " Achtung: Einige neu erstellte Dateien konnten nicht entfernt werden. Bitte den Speicherort prüfen."
            End If
            Return False
        Finally
            If key IsNot Nothing Then CryptographicOperations.ZeroMemory(key)
            ' Staging cleanup swallows its own errors so it never replaces the result or exception
            ' already produced.
            If stagingProfilePath IsNot Nothing Then
                Try
                    If IO.File.Exists(stagingProfilePath) Then IO.File.Delete(stagingProfilePath)
                Catch
                End Try
            End If
            If stagingDirectory IsNot Nothing Then
                Try
                    If IO.Directory.Exists(stagingDirectory) Then IO.Directory.Delete(stagingDirectory, True)
                Catch
                End Try
            End If
        End Try
    End Function

    Private NotInheritable Class WizardState
        ''' <summary>
        ''' Default used when the JSON lacks a Status value.
        ''' </summary>
        Public Property Status As String = "Pending"
        Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
    End Class
End Class
End Namespace
