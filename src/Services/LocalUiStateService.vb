' Keeps a small per-user UI state record as indented JSON under the local application data folder.
' The record holds the last profile that was used successfully and one auto-login binding, made of
' a profile file name, a key type and a key id. Every public member takes the shared lock and
' loads the whole record from disk; writers then change fields and save the full record back, so
' threads in this process never interleave a read-modify-write. Loading swallows every error and
' falls back to an empty record. Profiles are stored by file name only, so two paths ending in the
' same name share one setting.
Imports System.IO
Imports System.Text
Imports System.Text.Json

Namespace Services
    Public NotInheritable Class LocalUiStateService
        ''' <summary>
        ''' Saved as AutoLoginKeyType and compared case-insensitively when read back, so "usb" in
        ''' the file still counts as USB.
        ''' </summary>
        Public Const AutoLoginTypeUsb As String = "Usb"
        Public Const AutoLoginTypeDevice As String = "Device"

        ''' <summary>
        ''' Local application data keeps the state per user and per machine.
        ''' </summary>
        Private Shared ReadOnly StateDirectory As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Heimdall")
        ''' <summary>
        ''' SaveState writes a sibling ".tmp" file first and then moves it over this path.
        ''' </summary>
        Private Shared ReadOnly StateFilePath As String = Path.Combine(StateDirectory, "ui-state.json")
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True}
        ''' <summary>
        ''' Guards each load/save pair across threads of this process only; separate processes
        ''' writing the same file are not coordinated.
        ''' </summary>
        Private Shared ReadOnly StateLock As New Object()

        ''' <summary>
        ''' Shape of the JSON file. Property names become the JSON keys, so renaming one leaves
        ''' values already on disk unread. Keys missing from the file deserialize to Nothing.
        ''' </summary>
        Private NotInheritable Class LocalUiState
            Public Property LastSuccessfulProfileFileName As String
            Public Property AutoLoginProfileFileName As String
            Public Property AutoLoginKeyType As String
            Public Property AutoLoginKeyId As String
        End Class

        ''' <summary>
        ''' Copy handed to callers with trimmed values; KeyId is Nothing when none is stored.
        ''' </summary>
        Public NotInheritable Class AutoLoginConfiguration
            Public Property ProfileFileName As String
            Public Property KeyType As String
            Public Property KeyId As String
        End Class

        ''' <summary>
        ''' Private constructor because every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a missing or whitespace-only name, otherwise the stored name
        ''' trimmed.
        ''' </summary>
        Public Shared Function GetLastSuccessfulProfileFileName() As String
            SyncLock StateLock
                Dim state = LoadState()
                If String.IsNullOrWhiteSpace(state.LastSuccessfulProfileFileName) Then
                    Return Nothing
                End If

                Return state.LastSuccessfulProfileFileName.Trim()
            End SyncLock
        End Function

        ''' <summary>
        ''' Does nothing for a blank path or one ending in a separator, e.g. "C:\profiles\" yields
        ''' an empty file name. Write errors are swallowed, so the caller gets no signal on failure.
        ''' </summary>
        Public Shared Sub SetLastSuccessfulProfile(profilePath As String)
            If String.IsNullOrWhiteSpace(profilePath) Then
                Return
            End If

            Dim fileName = Path.GetFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) Then
                Return
            End If

            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    state.LastSuccessfulProfileFileName = fileName
                    SaveState(state)
                Catch
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns a configuration only when both a profile name and a key type are stored; the key
        ''' id is optional.
        ''' </summary>
        Public Shared Function GetAutoLoginConfiguration() As AutoLoginConfiguration
            SyncLock StateLock
                Dim state = LoadState()
                If String.IsNullOrWhiteSpace(state.AutoLoginProfileFileName) OrElse
                   String.IsNullOrWhiteSpace(state.AutoLoginKeyType) Then
                    Return Nothing
                End If

                Return New AutoLoginConfiguration With {
                    .ProfileFileName = state.AutoLoginProfileFileName.Trim(),
                    .KeyType = state.AutoLoginKeyType.Trim(),
                    .KeyId = If(String.IsNullOrWhiteSpace(state.AutoLoginKeyId), Nothing, state.AutoLoginKeyId.Trim())
                }
            End SyncLock
        End Function

        ''' <summary>
        ''' The profile name matches case-insensitively and the key id matches exactly, ordinal. The
        ''' argument is trimmed and the stored id was trimmed when saved, so " abc " matches a
        ''' stored "abc".
        ''' </summary>
        Public Shared Function IsUsbAutoLogin(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Dim state = LoadState()
                Return String.Equals(state.AutoLoginProfileFileName, fileName, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(state.AutoLoginKeyType, AutoLoginTypeUsb, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(state.AutoLoginKeyId, keyId.Trim(), StringComparison.Ordinal)
            End SyncLock
        End Function

        ''' <summary>
        ''' Replaces any existing binding, including a device one, because only one auto-login is
        ''' stored. Returns False on blank input or when the load/save throws.
        ''' </summary>
        Public Shared Function SetUsbAutoLogin(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    state.AutoLoginProfileFileName = fileName
                    state.AutoLoginKeyType = AutoLoginTypeUsb
                    state.AutoLoginKeyId = keyId.Trim()
                    SaveState(state)
                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Same flow as SetUsbAutoLogin, but the stored type is Device; it overwrites a USB binding
        ''' too.
        ''' </summary>
        Public Shared Function SetDeviceAutoLogin(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    state.AutoLoginProfileFileName = fileName
                    state.AutoLoginKeyType = AutoLoginTypeDevice
                    state.AutoLoginKeyId = keyId.Trim()
                    SaveState(state)
                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Matches only a Device binding with the same profile name and an exactly equal key id.
        ''' </summary>
        Public Shared Function IsDeviceAutoLogin(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Dim state = LoadState()
                Return String.Equals(state.AutoLoginProfileFileName, fileName, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(state.AutoLoginKeyType, AutoLoginTypeDevice, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(state.AutoLoginKeyId, keyId.Trim(), StringComparison.Ordinal)
            End SyncLock
        End Function

        ''' <summary>
        ''' True means the state no longer holds this USB binding, not that one was removed. False
        ''' comes only from blank input or a failed save.
        ''' </summary>
        Public Shared Function ClearUsbAutoLoginIfMatches(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    If Not String.Equals(state.AutoLoginProfileFileName, fileName, StringComparison.OrdinalIgnoreCase) OrElse
                       Not String.Equals(state.AutoLoginKeyType, AutoLoginTypeUsb, StringComparison.OrdinalIgnoreCase) OrElse
                       Not String.Equals(state.AutoLoginKeyId, keyId.Trim(), StringComparison.Ordinal) Then
                        ' A different or absent binding is left as it is, and nothing is written.
                        Return True
                    End If

                    ClearAutoLoginFields(state)
                    SaveState(state)
                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Device counterpart of ClearUsbAutoLoginIfMatches, with the same return meaning.
        ''' </summary>
        Public Shared Function ClearDeviceAutoLoginIfMatches(profilePath As String, keyId As String) As Boolean
            Dim fileName = GetProfileFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    If Not String.Equals(state.AutoLoginProfileFileName, fileName, StringComparison.OrdinalIgnoreCase) OrElse
                       Not String.Equals(state.AutoLoginKeyType, AutoLoginTypeDevice, StringComparison.OrdinalIgnoreCase) OrElse
                       Not String.Equals(state.AutoLoginKeyId, keyId.Trim(), StringComparison.Ordinal) Then
                        Return True
                    End If

                    ClearAutoLoginFields(state)
                    SaveState(state)
                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes even when the fields are already empty, which creates the file if it did not
        ''' exist.
        ''' </summary>
        Public Shared Function ClearAutoLogin() As Boolean
            SyncLock StateLock
                Try
                    Dim state = LoadState()
                    ClearAutoLoginFields(state)
                    SaveState(state)
                    Return True
                Catch
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' A malformed or unreadable file is treated as empty state. The next save then replaces it
        ''' with defaults plus the change being made.
        ''' </summary>
        Private Shared Function LoadState() As LocalUiState
            Try
                If Not File.Exists(StateFilePath) Then
                    Return New LocalUiState()
                End If

                Dim rawJson = File.ReadAllText(StateFilePath, Encoding.UTF8)
                If String.IsNullOrWhiteSpace(rawJson) Then
                    Return New LocalUiState()
                End If

                ' Deserialize returns Nothing for the JSON literal null, hence the fallback.
                Return If(JsonSerializer.Deserialize(Of LocalUiState)(rawJson, JsonOptions), New LocalUiState())
            Catch
                Return New LocalUiState()
            End Try
        End Function

        ''' <summary>
        ''' Exceptions pass through to the public callers, which catch them and report False.
        ''' </summary>
        Private Shared Sub SaveState(state As LocalUiState)
            If state Is Nothing Then
                state = New LocalUiState()
            End If

            ' CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(StateDirectory)

            Dim json = JsonSerializer.Serialize(state, JsonOptions)
            Dim tmpPath = StateFilePath & ".tmp"
            ' Written as UTF-8 without a byte order mark.
            File.WriteAllText(tmpPath, json, New UTF8Encoding(False))
            ' The old file is replaced only after the new content is fully written. A failure
            ' during the write leaves the previous file untouched, with at most a stray .tmp next
            ' to it.
            File.Move(tmpPath, StateFilePath, True)
        End Sub

        ''' <summary>
        ''' Clears all three auto-login fields together so no partial binding remains; the last
        ''' successful profile is kept.
        ''' </summary>
        Private Shared Sub ClearAutoLoginFields(state As LocalUiState)
            state.AutoLoginProfileFileName = Nothing
            state.AutoLoginKeyType = Nothing
            state.AutoLoginKeyId = Nothing
        End Sub

        ''' <summary>
        ''' Trims the file name so stored names and compared names agree, e.g. "C:\p\ a.json "
        ''' becomes "a.json".
        ''' </summary>
        Private Shared Function GetProfileFileName(profilePath As String) As String
            If String.IsNullOrWhiteSpace(profilePath) Then
                Return Nothing
            End If

            Dim fileName = Path.GetFileName(profilePath)
            If String.IsNullOrWhiteSpace(fileName) Then
                Return Nothing
            End If

            Return fileName.Trim()
        End Function
    End Class
End Namespace
