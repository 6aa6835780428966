' Loads and saves the session timeout as indented JSON in a Heimdall folder under the user's local
' application data, with both paths guarded by SettingsLock. Load falls back to the default of 15
' minutes: silently when the file is missing, and with a warning on read, parse or validation
' errors. Save validates the value, writes a temporary file, swaps it in, and then raises
' SettingsSaved.
Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Text.Json

Namespace Services

    Public NotInheritable Class HeimdallSettingsService

        Private Sub New()
        End Sub

        Private Shared ReadOnly SettingsDirectory As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Heimdall")

        Private Shared ReadOnly SettingsFilePath As String =
            Path.Combine(SettingsDirectory, "heimdall-settings.json")

        Private Shared ReadOnly SettingsLock As New Object()
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .WriteIndented = True,
            .PropertyNameCaseInsensitive = True
        }

        Public Shared Event SettingsSaved(sessionTimeoutMinutes As Integer)

        ''' <summary>
        ''' Only these exact values are valid; for example, 10 or -1 returns False. Save and Load
        ''' both rely on this list.
        ''' </summary>
        Public Shared Function IsAllowedTimeout(minutes As Integer) As Boolean
            Select Case minutes
                Case 0, 1, 5, 15, 30, 60, 120
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Shared Function Load() As HeimdallSettings
            Dim warning As String = Nothing
            Return Load(warning)
        End Function

        ''' <summary>
        ''' A missing file or directory gives the default with no warning. IO, permission, security
        ''' and JSON errors give the default with a warning. JSON that deserializes to Nothing or
        ''' holds a disallowed timeout also gives a warning. Exception types not listed here
        ''' propagate to the caller.
        ''' </summary>
        Public Shared Function Load(ByRef warning As String) As HeimdallSettings
            SyncLock SettingsLock
                warning = Nothing

                Try
                    Dim json = File.ReadAllText(SettingsFilePath, Encoding.UTF8)
                    Dim settings = JsonSerializer.Deserialize(Of HeimdallSettings)(json, JsonOptions)

                    If settings IsNot Nothing AndAlso IsAllowedTimeout(settings.SessionTimeoutMinutes) Then
                        Return settings
                    End If

                    warning = "Die gespeicherte Einstellung ist ungültig. Standardwert: 15 Minuten."
                Catch ex As FileNotFoundException
                    Return New HeimdallSettings()
                Catch ex As DirectoryNotFoundException
                    Return New HeimdallSettings()
                Catch ex As IOException
                    warning = "Die Einstellungen konnten nicht geladen werden. Standardwert: 15 Minuten."
                Catch ex As UnauthorizedAccessException
                    warning = "Die Einstellungen konnten nicht geladen werden. Standardwert: 15 Minuten."
                Catch ex As SecurityException
                    warning = "Die Einstellungen konnten nicht geladen werden. Standardwert: 15 Minuten."
                Catch ex As JsonException
                    warning = "Die Einstellungen konnten nicht geladen werden. Standardwert: 15 Minuten."
                End Try

                Return New HeimdallSettings()
            End SyncLock
        End Function

        Public Shared Sub Save(settings As HeimdallSettings)
            If settings Is Nothing Then
                Throw New ArgumentNullException(NameOf(settings))
            End If

            ' Only the known field is copied, so validation and serialization work on a separate
            ' object and never change the caller's instance.
            Dim cleanSettings = New HeimdallSettings() With {
                .SessionTimeoutMinutes = settings.SessionTimeoutMinutes
            }

            If Not IsAllowedTimeout(cleanSettings.SessionTimeoutMinutes) Then
                Throw New ArgumentOutOfRangeException(NameOf(settings), "Erlaubt sind 0, 1, 5, 15, 30, 60 und 120 Minuten.")
            End If

            SyncLock SettingsLock
                Directory.CreateDirectory(SettingsDirectory)

                ' A Guid in "N" format makes the temporary name unique, and CreateNew below fails
                ' instead of overwriting an existing file.
                Dim tempPath = Path.Combine(SettingsDirectory, "heimdall-settings." & Guid.NewGuid().ToString("N") & ".tmp")

                Try
                    Dim json = JsonSerializer.Serialize(cleanSettings, JsonOptions)
                    Dim jsonBytes = New UTF8Encoding(False).GetBytes(json)

                    Using stream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                        stream.Write(jsonBytes, 0, jsonBytes.Length)
                        ' Flush(True) pushes the bytes to disk before the swap, so the settings
                        ' file is only replaced by fully written content.
                        stream.Flush(True)
                    End Using

                    ' File.Replace needs an existing destination, so the first save uses Move
                    ' instead. Passing Nothing as the backup path means no backup copy is kept.
                    If File.Exists(SettingsFilePath) Then
                        File.Replace(tempPath, SettingsFilePath, Nothing)
                    Else
                        File.Move(tempPath, SettingsFilePath)
                    End If
                Finally
                    ' After a successful replace or move, the temporary file is gone and Delete
                    ' does nothing. After a failure, Delete removes the leftover file, and its own
                    ' errors are ignored so they do not hide the original exception.
                    Try
                        File.Delete(tempPath)
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    Catch ex As SecurityException
                    End Try
                End Try
            End SyncLock

            Try
                ' The event is raised after SettingsLock is released. A handler exception is
                ' swallowed because the file has already been saved.
                RaiseEvent SettingsSaved(cleanSettings.SessionTimeoutMinutes)
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
