' Tries to sign in unattended from a stored auto-login configuration and reports the outcome in an
' AutoLoginAttemptResult instead of throwing. TryAutoLogin reads the configuration and finds the
' named profile file among the login profiles. It then loads the profile's envelope, checks that
' the configured key id still has a slot there, and branches by key type to a device-key or
' USB-key search. Each search reads candidate key files as JSON, filters them by marker, key id
' and profile id, and passes the first match to AuthenticationService. After login, the session's
' profile file name must equal the configured one, or the session is cleared again.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services

    ''' <summary>
    ''' Attempted stays False when a session already exists or no configuration is returned, so
    ''' callers can tell "nothing to do" apart from a failed attempt. Success becomes True only at
    ''' the very end of TryAutoLogin.
    ''' </summary>
    Public NotInheritable Class AutoLoginAttemptResult
        Public Property Attempted As Boolean
        Public Property Success As Boolean
        ''' <summary>
        ''' KeyType is filled in before validation, so it is set even on failure. ProfilePath stays
        ''' Nothing when the profile lookup finds nothing.
        ''' </summary>
        Public Property KeyType As String
        Public Property ProfilePath As String
        Public Property FailureReason As String
    End Class

    Public NotInheritable Class AutoLoginService

        ''' <summary>
        ''' Case-insensitive property matching lets key-file JSON bind even when property names
        ''' differ in casing from the model classes.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        ''' <summary>
        ''' All members are Shared; the private constructor keeps the class from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each check returns early with a German reason text. Success requires that the login call
        ''' returned True, that SessionManager reports a session, and that the opened profile is the
        ''' configured one.
        ''' </summary>
        Public Shared Function TryAutoLogin() As AutoLoginAttemptResult
            Dim result As New AutoLoginAttemptResult()

            ' 1) Wenn bereits angemeldet, nichts tun.
            If SessionManager.IsLoggedIn Then
                Return result
            End If

            ' 2) AutoLogin-Konfiguration aus local.ui prüfen.
            Dim config = LocalUiStateService.GetAutoLoginConfiguration()
            ' No configuration means auto-login is off, so this is not counted as an attempt.
            If config Is Nothing Then
                Return result
            End If

            ' Every return from here on is a real attempt, and every one except the last carries a
            ' FailureReason.
            result.Attempted = True
            result.KeyType = config.KeyType

            ' 3) Konfiguration validieren.
            If String.IsNullOrWhiteSpace(config.ProfileFileName) Then
                result.FailureReason = "Auto-Login-Profil fehlt."
                Return result
            End If

            If String.IsNullOrWhiteSpace(config.KeyId) Then
                result.FailureReason = "Auto-Login-KeyId fehlt."
                Return result
            End If

            ' Only a file name is configured, and the full path is resolved at each start from the
            ' current profiles directory.
            Dim profilePath As String = FindConfiguredProfilePath(config.ProfileFileName)
            result.ProfilePath = profilePath

            If String.IsNullOrWhiteSpace(profilePath) Then
                result.FailureReason = "Das für Auto-Login konfigurierte Profil wurde nicht gefunden."
                Return result
            End If

            ' 4) Profil laden und sicherstellen, dass der konfigurierte Key noch verknüpft ist.
            Dim envelope = LoadEnvelopeForLogin(profilePath)
            If envelope Is Nothing Then
                result.FailureReason = "Das für Auto-Login konfigurierte Profil konnte nicht geprüft werden."
                Return result
            End If

            ' A key that was unlinked from the profile stops auto-login here, before any key file
            ' is read.
            If Not ProfileContainsConfiguredKey(envelope, config.KeyType, config.KeyId) Then
                result.FailureReason = "Der konfigurierte Auto-Login-Key ist im Profil nicht mehr verknüpft."
                Return result
            End If

            Dim loginReason As String = Nothing
            Dim loginResult = False

            ' 5) Device-Login versuchen.
            If String.Equals(config.KeyType, "Device", StringComparison.OrdinalIgnoreCase) Then
                loginResult = TryDeviceAutoLogin(config, envelope, loginReason)

                ' 6) USB-Login versuchen.
            ElseIf String.Equals(config.KeyType, "Usb", StringComparison.OrdinalIgnoreCase) Then
                loginResult = TryUsbAutoLogin(config, envelope, loginReason)

            Else
                result.FailureReason = "Unbekannter Auto-Login-Keytyp."
                Return result
            End If

            ' A login call that returns True without an active session still counts as failed. A
            ' blank reason from the login path is replaced by generic text.
            If Not loginResult OrElse Not SessionManager.IsLoggedIn Then
                result.FailureReason = If(String.IsNullOrWhiteSpace(loginReason),
                                          "Automatische Anmeldung war nicht möglich.",
                                          loginReason)
                Return result
            End If

            ' Absicherung: genau das konfigurierte Profil muss geöffnet sein.
            If String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) OrElse
                Not String.Equals(Path.GetFileName(SessionManager.CurrentProfilePath),
                                  Path.GetFileName(profilePath),
                                  StringComparison.OrdinalIgnoreCase) Then
                ' Only file names are compared, case-insensitively. When another profile was
                ' opened, the session is ended with the Logout reason before failure is reported,
                ' so that profile does not stay open.
                SessionManager.Clear(SessionEndReason.Logout)
                result.FailureReason = "Der Auto-Login-Key hat ein anderes Profil geöffnet."
                Return result
            End If

            result.Success = True
            result.FailureReason = Nothing
            Return result

        End Function

        ''' <summary>
        ''' Only the first key file that passes every filter is used, and its login result is
        ''' returned as is, even False; later candidates are not tried. The fixed "not available"
        ''' reason is set only when no file passes.
        ''' </summary>
        Private Shared Function TryDeviceAutoLogin(config As LocalUiStateService.AutoLoginConfiguration, envelope As ProfileFileEnvelope, ByRef failureReason As String) As Boolean
            failureReason = Nothing

            For Each keyPath In AuthenticationService.FindDeviceKeyFiles()
                Dim keyFile As HeimdallDeviceKeyFile = Nothing

                ' Unreadable files and files that are not valid JSON are skipped without a reason
                ' text.
                If Not TryReadDeviceKeyFile(keyPath, keyFile) Then
                    Continue For
                End If

                ' The marker is compared ordinally and case-sensitively, so a file with the USB
                ' marker or any other text is skipped.
                If keyFile Is Nothing OrElse
                    Not String.Equals(keyFile.Magic, "HEIMDALL_DEVICE_KEY", StringComparison.Ordinal) Then
                    Continue For
                End If

                If Not String.Equals(keyFile.KeyId, config.KeyId, StringComparison.Ordinal) Then
                    Continue For
                End If

                ' A key file without a profile id passes this filter (see KeyFileMatchesProfile).
                If Not KeyFileMatchesProfile(keyFile.ProfileId, envelope.ProfileId) Then
                    Continue For
                End If

                ' failureReason is passed through ByRef, so AuthenticationService's own reason
                ' reaches TryAutoLogin.
                Return AuthenticationService.LoginWithDeviceKey(keyPath, failureReason)
            Next

            failureReason = "Der konfigurierte Geräte-Key ist auf diesem Rechner nicht verfügbar."
            Return False
        End Function

        ''' <summary>
        ''' Mirrors TryDeviceAutoLogin, but it takes candidates from removable drives and requires
        ''' the USB marker.
        ''' </summary>
        Private Shared Function TryUsbAutoLogin(config As LocalUiStateService.AutoLoginConfiguration, envelope As ProfileFileEnvelope, ByRef failureReason As String) As Boolean
            failureReason = Nothing

            For Each keyPath In FindUsbKeyFiles()
                Dim keyFile As HeimdallUsbKeyFile = Nothing

                If Not TryReadUsbKeyFile(keyPath, keyFile) Then
                    Continue For
                End If

                If keyFile Is Nothing OrElse
                    Not String.Equals(keyFile.Magic, "HEIMDALL_USB_KEY", StringComparison.Ordinal) Then
                    Continue For
                End If

                If Not String.Equals(keyFile.KeyId, config.KeyId, StringComparison.Ordinal) Then
                    Continue For
                End If

                If Not KeyFileMatchesProfile(keyFile.ProfileId, envelope.ProfileId) Then
                    Continue For
                End If

                Return AuthenticationService.LoginWithUsbKey(keyPath, failureReason)
            Next

            failureReason = "Der konfigurierte USB-Key ist nicht eingesteckt oder nicht verfügbar."
            Return False
        End Function

        ''' <summary>
        ''' Returns the first listed login profile whose file name equals the trimmed configured
        ''' name, ignoring case, so a configured name with surrounding spaces still matches. Returns
        ''' Nothing when the directory is missing, nothing matches, or the enumeration throws.
        ''' </summary>
        Private Shared Function FindConfiguredProfilePath(profileFileName As String) As String
            If String.IsNullOrWhiteSpace(profileFileName) Then
                Return Nothing
            End If

            Dim profilesDirectory = HeimdallPaths.ProfilesDirectory

            If Not Directory.Exists(profilesDirectory) Then
                Return Nothing
            End If

            Try
                For Each profilePath In ProfilePasswordChangeService.GetLoginProfilePaths(profilesDirectory)
                    Dim fileName = Path.GetFileName(profilePath)

                    If String.Equals(fileName, profileFileName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        Return profilePath
                    End If
                Next
            Catch
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing for a blank path, a blank or missing inspection file, or any exception
        ''' while resolving or loading. TryAutoLogin reports all of these as "could not be checked".
        ''' </summary>
        Private Shared Function LoadEnvelopeForLogin(profilePath As String) As ProfileFileEnvelope
            If String.IsNullOrWhiteSpace(profilePath) Then
                Return Nothing
            End If

            Try
                Dim inspectionPath = ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath)

                If String.IsNullOrWhiteSpace(inspectionPath) OrElse Not File.Exists(inspectionPath) Then
                    Return Nothing
                End If

                Return ProfileFileService.LoadEnvelope(inspectionPath)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The key type picks the slot list (Device or USB). KeyId is compared ordinally and
        ''' case-sensitively, unlike the key type. Null lists and null slots never match, and an
        ''' unknown key type returns False.
        ''' </summary>
        Private Shared Function ProfileContainsConfiguredKey(envelope As ProfileFileEnvelope, keyType As String, keyId As String) As Boolean
            If envelope Is Nothing OrElse String.IsNullOrWhiteSpace(keyId) Then
                Return False
            End If

            If String.Equals(keyType, "Device", StringComparison.OrdinalIgnoreCase) Then
                Return envelope.DeviceLoginSlots IsNot Nothing AndAlso
                    envelope.DeviceLoginSlots.Any(Function(slot)
                                                      Return slot IsNot Nothing AndAlso
                                                          String.Equals(slot.KeyId, keyId, StringComparison.Ordinal)
                                                  End Function)
            End If

            If String.Equals(keyType, "Usb", StringComparison.OrdinalIgnoreCase) Then
                Return envelope.UsbKeySlots IsNot Nothing AndAlso
                    envelope.UsbKeySlots.Any(Function(slot)
                                                 Return slot IsNot Nothing AndAlso
                                                     String.Equals(slot.KeyId, keyId, StringComparison.Ordinal)
                                             End Function)
            End If

            Return False
        End Function

        ''' <summary>
        ''' A key file with a blank profile id is accepted for any profile. A key bound to a profile
        ''' is rejected when the envelope has no id. Otherwise the ids must match exactly; for
        ''' example, "A" against "a" gives False.
        ''' </summary>
        Private Shared Function KeyFileMatchesProfile(keyProfileId As String, expectedProfileId As String) As Boolean
            If String.IsNullOrWhiteSpace(keyProfileId) Then
                Return True
            End If

            If String.IsNullOrWhiteSpace(expectedProfileId) Then
                Return False
            End If

            Return String.Equals(keyProfileId, expectedProfileId, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Collects *.huk files from the top level of a Heimdall folder on each ready removable
        ''' drive and from the drive root; subfolders are not searched. The case-insensitive HashSet
        ''' drops duplicate paths.
        ''' </summary>
        Private Shared Function FindUsbKeyFiles() As List(Of String)
            Dim keyFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Try
                For Each drive As DriveInfo In DriveInfo.GetDrives()
                    Dim isReady As Boolean

                    ' Reading IsReady can throw for some drives, and such a drive is treated as
                    ' not ready so the scan goes on.
                    Try
                        isReady = drive.IsReady AndAlso drive.DriveType = DriveType.Removable
                    Catch
                        isReady = False
                    End Try

                    If Not isReady Then
                        Continue For
                    End If

                    ' An access error on one drive skips only that drive. The outer Catch covers a
                    ' failure of GetDrives itself.
                    Try
                        Dim rootPath = drive.RootDirectory.FullName
                        Dim heimdallFolder = Path.Combine(rootPath, "Heimdall")

                        If Directory.Exists(heimdallFolder) Then
                            For Each keyFile In Directory.GetFiles(heimdallFolder, "*.huk", SearchOption.TopDirectoryOnly)
                                keyFiles.Add(keyFile)
                            Next
                        End If

                        For Each keyFile In Directory.GetFiles(rootPath, "*.huk", SearchOption.TopDirectoryOnly)
                            keyFiles.Add(keyFile)
                        Next
                    Catch
                    End Try
                Next
            Catch
            End Try

            Return keyFiles.ToList()
        End Function

        ''' <summary>
        ''' keyFile is reset first, so it is Nothing on every False return. Returns True only when
        ''' deserialization gives an object, and any exception, including invalid JSON, gives False.
        ''' </summary>
        Private Shared Function TryReadUsbKeyFile(filePath As String, ByRef keyFile As HeimdallUsbKeyFile) As Boolean
            keyFile = Nothing

            Try
                If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                    Return False
                End If

                Dim json = File.ReadAllText(filePath, Encoding.UTF8)
                keyFile = JsonSerializer.Deserialize(Of HeimdallUsbKeyFile)(json, JsonOptions)

                Return keyFile IsNot Nothing
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same contract as TryReadUsbKeyFile, but for the device key model.
        ''' </summary>
        Private Shared Function TryReadDeviceKeyFile(filePath As String, ByRef keyFile As HeimdallDeviceKeyFile) As Boolean
            keyFile = Nothing

            Try
                If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                    Return False
                End If

                Dim json = File.ReadAllText(filePath, Encoding.UTF8)
                keyFile = JsonSerializer.Deserialize(Of HeimdallDeviceKeyFile)(json, JsonOptions)

                Return keyFile IsNot Nothing
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
