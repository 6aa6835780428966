' Checks an update manifest's download address and checksum, then fetches the installer into an
' Updates folder under local application data. The file gets its final name only after its SHA-256
' matches. DownloadAndVerifyAsync drives the whole path. It validates inputs and removes older
' installers and leftover partial files. It reuses an earlier download whose hash still matches.
' Otherwise it streams to a ".download" temp file, hashes it and moves it into place. Failures
' come back in HeimdallUpdateDownloadResult, and partial files are removed on the way out.
Imports System.Net.Http
Imports System.Security.Cryptography

Namespace Core
''' <summary>
''' Beschreibt das Ergebnis eines Download- und Verifikationsvorgangs.
''' </summary>
Public Class HeimdallUpdateDownloadResult
    ''' <summary>
    ''' Gibt an, ob der Vorgang erfolgreich war.
    ''' </summary>
    Public Property Success As Boolean

    ''' <summary>
    ''' Pfad zum geprüften Installer.
    ''' </summary>
    Public Property InstallerPath As String

    ''' <summary>
    ''' Fehlermeldung bei einem Problem.
    ''' </summary>
    Public Property ErrorMessage As String
End Class

Public NotInheritable Class UpdateDownloadService
    ''' <summary>
    ''' This client is separate from the update check's client and has a ten-minute timeout instead
    ''' of six seconds, so large installers can finish.
    ''' </summary>
    Private Shared ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromMinutes(10)
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Convert.ToHexString yields 64 uppercase hex characters, the same form NormalizeSha256
    ''' produces for the expected value.
    ''' </summary>
    Private Shared Function CalculateSha256(filePath As String) As String
        Using stream As IO.FileStream = IO.File.OpenRead(filePath)
            Using sha As SHA256 = SHA256.Create()
                Dim hash As Byte() = sha.ComputeHash(stream)
                Return Convert.ToHexString(hash)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Only ordinary spaces are removed, so "ab 12 …" becomes "AB12…". Tabs or colons stay in the
    ''' value, and IsValidSha256 then rejects it.
    ''' </summary>
    Private Shared Function NormalizeSha256(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Return value.Trim().Replace(" ", String.Empty).ToUpperInvariant()
    End Function

    Private Shared Function IsValidSha256(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        ' A hash of 32 bytes is 64 hex digits, so any other length can never match
        ' CalculateSha256.
        If value.Length <> 64 Then
            Return False
        End If

        For Each character As Char In value
            If Not Uri.IsHexDigit(character) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Turns the manifest version into part of a file name. "1/2" becomes "1_2", and an empty or
    ''' missing version gives "Update".
    ''' </summary>
    Private Shared Function SanitizeFileNamePart(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "Update"
        End If

        Dim result As String = value.Trim()
        For Each invalidCharacter As Char In IO.Path.GetInvalidFileNameChars()
            result = result.Replace(invalidCharacter, "_"c)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs before the cached-installer check, so keepPath survives while installers of other
    ''' versions and stale ".download" files are deleted. Any directory error is swallowed.
    ''' </summary>
    Private Shared Sub CleanupOtherInstallers(updateDirectory As String, keepPath As String)
        Try
            For Each filePath As String In IO.Directory.GetFiles(updateDirectory, "Heimdall-Setup-*.exe", IO.SearchOption.TopDirectoryOnly)
                If Not String.Equals(filePath, keepPath, StringComparison.OrdinalIgnoreCase) Then
                    TryDelete(filePath)
                End If
            Next

            For Each filePath As String In IO.Directory.GetFiles(updateDirectory, "*.download", IO.SearchOption.TopDirectoryOnly)
                TryDelete(filePath)
            Next
        Catch
            ' Aufräumen darf den Update-Vorgang nicht unterbrechen.
        End Try
    End Sub

    Private Shared Sub TryDelete(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then
            Return
        End If

        Try
            If IO.File.Exists(filePath) Then
                IO.File.Delete(filePath)
            End If
        Catch
            ' Bereinigung ist hilfreich, aber kein harter Fehler.
        End Try
    End Sub

    ''' <summary>
    ''' Lädt den Installer herunter und prüft dessen Integrität vor dem Start.
    ''' </summary>
    Public Shared Async Function DownloadAndVerifyAsync(manifest As HeimdallUpdateManifest) As Task(Of HeimdallUpdateDownloadResult)
        Dim result As New HeimdallUpdateDownloadResult() With {
            .Success = False,
            .InstallerPath = String.Empty,
            .ErrorMessage = String.Empty
        }

        Dim tempPath As String = Nothing

        Try
            If manifest Is Nothing Then
                result.ErrorMessage = "Keine Update-Informationen verfügbar."
                Return result
            End If

            ' Checks run from cheapest to most expensive, and each failure returns its own message
            ' before any file is touched.
            If String.IsNullOrWhiteSpace(manifest.DownloadUrl) Then
                result.ErrorMessage = "Für das Update wurde keine Download-Adresse angegeben."
                Return result
            End If

            If String.IsNullOrWhiteSpace(manifest.Sha256) Then
                result.ErrorMessage = "Für das Update wurde keine SHA-256-Prüfsumme angegeben."
                Return result
            End If

            Dim downloadUri As Uri = Nothing
            If Not Uri.TryCreate(manifest.DownloadUrl, UriKind.Absolute, downloadUri) Then
                result.ErrorMessage = "Die Download-Adresse des Updates ist ungültig."
                Return result
            End If

            If Not String.Equals(downloadUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                result.ErrorMessage = "Updates dürfen ausschließlich über HTTPS geladen werden."
                Return result
            End If

            ' AbsolutePath excludes the query string, so an address whose path ends in ".exe"
            ' passes even with parameters. A path ending in ".zip" fails.
            If Not String.Equals(IO.Path.GetExtension(downloadUri.AbsolutePath), ".exe", StringComparison.OrdinalIgnoreCase) Then
                result.ErrorMessage = "Die Update-Adresse verweist nicht auf einen gültigen Heimdall-Installer."
                Return result
            End If

            Dim expectedHash As String = NormalizeSha256(manifest.Sha256)
            If Not IsValidSha256(expectedHash) Then
                result.ErrorMessage = "Die SHA-256-Prüfsumme des Updates ist ungültig."
                Return result
            End If

            Dim updateDirectory As String = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Heimdall",
                "Updates")

            IO.Directory.CreateDirectory(updateDirectory)

            Dim safeVersionText As String = SanitizeFileNamePart(manifest.Version)
            Dim installerPath As String = IO.Path.Combine(updateDirectory, $"Heimdall-Setup-{safeVersionText}-x64.exe")
            CleanupOtherInstallers(updateDirectory, installerPath)

            ' A file with the same name from an earlier run is reused only if its hash still
            ' matches. Otherwise it is deleted and downloaded again.
            If IO.File.Exists(installerPath) Then
                If String.Equals(CalculateSha256(installerPath), expectedHash, StringComparison.OrdinalIgnoreCase) Then
                    result.Success = True
                    result.InstallerPath = installerPath
                    Return result
                Else
                    TryDelete(installerPath)
                End If
            End If

            tempPath = installerPath & ".download"
            ' FileMode.CreateNew below throws if the file already exists, so any leftover temp
            ' file is removed first.
            TryDelete(tempPath)

            ' ResponseHeadersRead returns as soon as the headers arrive, so the body is streamed
            ' to disk instead of being buffered in memory.
            Using response As HttpResponseMessage = Await _httpClient.GetAsync(downloadUri, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                ' After automatic redirects the request message carries the final address, and
                ' anything other than HTTPS is rejected. Returning here leaves no file behind,
                ' because the temp file has not been created yet.
                Dim finalRequestUri As Uri = response.RequestMessage?.RequestUri
                If finalRequestUri Is Nothing OrElse Not String.Equals(finalRequestUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                    result.ErrorMessage = "Der Update-Download wurde auf eine unsichere Adresse umgeleitet."
                    Return result
                End If

                Using responseStream As IO.Stream = Await response.Content.ReadAsStreamAsync()
                    Using fileStream As New IO.FileStream(tempPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 81920, useAsync:=True)
                        Await responseStream.CopyToAsync(fileStream)
                    End Using
                End Using
            End Using

            ' The hash is checked on the temp file, so the final installer name only ever receives
            ' content that matched the manifest.
            If Not String.Equals(CalculateSha256(tempPath), expectedHash, StringComparison.OrdinalIgnoreCase) Then
                TryDelete(tempPath)
                result.ErrorMessage = "Die Integritätsprüfung des heruntergeladenen Updates ist fehlgeschlagen."
                Return result
            End If

            ' Clearing tempPath afterwards tells the Catch block that no partial file is left to
            ' delete.
            IO.File.Move(tempPath, installerPath, True)
            tempPath = Nothing

            result.Success = True
            result.InstallerPath = installerPath
            Return result

        Catch ex As Exception
            ' Once tempPath is set, an exception can leave a partial download behind, and it is
            ' removed here before the message is reported.
            If Not String.IsNullOrWhiteSpace(tempPath) Then
                TryDelete(tempPath)
            End If

            result.ErrorMessage = ex.Message
            Return result
        End Try
    End Function
End Class
End Namespace
