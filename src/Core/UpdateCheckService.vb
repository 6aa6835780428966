' Works out the installed program version and compares it with the version named in a JSON
' manifest fetched over HTTP. GetInstalledVersionText reads the entry assembly's version.
' TryParseVersion and FormatVersion reduce each version to a three-part Major.Minor.Build form, so
' both sides compare alike. CheckAsync parses that installed text again, downloads and
' deserializes the manifest, and reports the outcome in a HeimdallUpdateCheckResult instead of
' throwing. The stored Manifest is what DownloadAndVerifyAsync consumes later.
Imports System.Net.Http
Imports System.Reflection
Imports System.Text.Json

Namespace Core
''' <summary>
''' Beschreibt das Ergebnis einer Update-Prüfung.
''' </summary>
Public Class HeimdallUpdateCheckResult
    ''' <summary>
    ''' Gibt an, ob die Prüfung erfolgreich abgeschlossen wurde.
    ''' </summary>
    Public Property Success As Boolean

    ''' <summary>
    ''' Die aktuell installierte Version.
    ''' </summary>
    Public Property InstalledVersion As String

    ''' <summary>
    ''' Die verfügbare Version aus dem Update-Manifest.
    ''' </summary>
    Public Property AvailableVersion As String

    ''' <summary>
    ''' Gibt an, ob eine neuere Version verfügbar ist.
    ''' </summary>
    Public Property IsUpdateAvailable As Boolean

    ''' <summary>
    ''' Das empfangene Manifest.
    ''' </summary>
    Public Property Manifest As HeimdallUpdateManifest

    ''' <summary>
    ''' Fehlermeldung bei einem Problem.
    ''' </summary>
    Public Property ErrorMessage As String
End Class

''' <summary>
''' Prüft online, ob eine neuere Heimdall-Version verfügbar ist.
''' </summary>
Public NotInheritable Class UpdateCheckService
    ''' <summary>
    ''' Öffentlicher Ort des Update-Manifests.
    ''' </summary>
    Public Const ManifestUrl As String = "https://updates.example/Heimdall/Update/update.json"

    ''' <summary>
    ''' One client is shared by all calls. After six seconds without an answer the request is
    ''' cancelled, and CheckAsync turns that exception into an ErrorMessage.
    ''' </summary>
    Private Shared ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(6)
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gibt die aktuell installierte Version als lesbaren Text zurück.
    ''' </summary>
    Public Shared Function GetInstalledVersionText() As String
        ' GetEntryAssembly can return Nothing, for example when code runs from an unmanaged host,
        ' so the executing assembly is used instead.
        Dim entryAssembly As Assembly = Assembly.GetEntryAssembly()
        If entryAssembly Is Nothing Then
            entryAssembly = Assembly.GetExecutingAssembly()
        End If

        ' The informational version is tried first because it may carry suffixes that
        ' TryParseVersion strips. If it is missing or cannot be parsed, the assembly name version
        ' is used.
        Dim informationalVersion As String =
            entryAssembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion

        If informationalVersion Is Nothing Then
            informationalVersion = String.Empty
        End If

        Dim parsedVersion As Version = Nothing
        If TryParseVersion(informationalVersion, parsedVersion) Then
            Return FormatVersion(parsedVersion)
        End If

        parsedVersion = entryAssembly.GetName().Version
        If parsedVersion Is Nothing Then
            ' "Unbekannt" does not pass TryParseVersion in CheckAsync, so the check ends with an
            ' error instead of comparing.
            Return "Unbekannt"
        End If

        Return FormatVersion(parsedVersion)
    End Function

    Private Shared Function TryParseVersion(value As String, ByRef parsed As Version) As Boolean
        parsed = Nothing

        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Dim cleanedValue As String = value.Trim()
        ' Build metadata after '+' is cut first, then a prerelease part after '-'.
        ' "2.1.0-rc.1+sha.5" becomes "2.1.0-rc.1" and then "2.1.0".
        Dim plusIndex As Integer = cleanedValue.IndexOf("+"c)
        If plusIndex >= 0 Then
            cleanedValue = cleanedValue.Substring(0, plusIndex)
        End If

        Dim dashIndex As Integer = cleanedValue.IndexOf("-"c)
        If dashIndex >= 0 Then
            cleanedValue = cleanedValue.Substring(0, dashIndex)
        End If

        ' Version.TryParse accepts two to four numeric parts, so "3" or "v2.0" return False.
        Return System.Version.TryParse(cleanedValue, parsed)
    End Function

    Private Shared Function FormatVersion(value As Version) As String
        If value Is Nothing Then
            Return "Unbekannt"
        End If

        Dim build As Integer = If(value.Build >= 0, value.Build, 0)
        Return $"{value.Major}.{value.Minor}.{build}"
    End Function

    ''' <summary>
    ''' Prüft, ob eine neuere Heimdall-Version online verfügbar ist.
    ''' </summary>
    Public Shared Async Function CheckAsync() As Task(Of HeimdallUpdateCheckResult)
        Dim installedVersionText As String = GetInstalledVersionText()
        ' Success and IsUpdateAvailable start as False, so each early Return reports a failure.
        Dim result As New HeimdallUpdateCheckResult() With {
            .InstalledVersion = installedVersionText,
            .AvailableVersion = String.Empty,
            .Success = False,
            .IsUpdateAvailable = False
        }

        Try
            Dim currentVersion As Version = Nothing
            If Not TryParseVersion(installedVersionText, currentVersion) Then
                result.ErrorMessage = "Die installierte Heimdall-Version konnte nicht ausgewertet werden."
                Return result
            End If

            ' EnsureSuccessStatusCode throws for any status outside 2xx, and the Catch copies that
            ' message into ErrorMessage.
            Using response As HttpResponseMessage = Await _httpClient.GetAsync(ManifestUrl).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
                Dim json As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                Dim serializerOptions As New JsonSerializerOptions() With {
                    .PropertyNameCaseInsensitive = True
                }

                Dim manifest As HeimdallUpdateManifest =
                    JsonSerializer.Deserialize(Of HeimdallUpdateManifest)(json, serializerOptions)

                ' Deserialize returns Nothing for the JSON literal null. An empty object yields a
                ' manifest without a Version.
                If manifest Is Nothing OrElse String.IsNullOrWhiteSpace(manifest.Version) Then
                    result.ErrorMessage = "Die Update-Information enthält keine gültige Versionsnummer."
                    Return result
                End If

                Dim availableVersion As Version = Nothing
                If Not TryParseVersion(manifest.Version, availableVersion) Then
                    result.ErrorMessage = "Die verfügbare Heimdall-Version konnte nicht ausgewertet werden."
                    Return result
                End If

                result.Manifest = manifest
                result.AvailableVersion = FormatVersion(availableVersion)
                ' Compare both versions with the same three parts as the installed version.
                availableVersion = System.Version.Parse(result.AvailableVersion)
                result.IsUpdateAvailable = availableVersion.CompareTo(currentVersion) > 0
                result.Success = True

                Return result
            End Using
        Catch ex As Exception
            ' Network, timeout and JSON errors all end here, each with the exception's own
            ' message.
            result.ErrorMessage = ex.Message
            Return result
        End Try
    End Function
End Class
End Namespace
