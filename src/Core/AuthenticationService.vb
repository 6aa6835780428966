Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports WPFLernenUI.Heimdall.Command
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Namespace Core

    ''' <summary>
    ''' Entry point for the password, USB-key and device-key logins. It also provides the read-only
    ''' status probes for both key types.
    ''' </summary>
    Public NotInheritable Class AuthenticationService

        ''' <summary>
        ''' These match AES-256-GCM: a 32-byte key, a 12-byte nonce and a 16-byte tag.
        ''' </summary>
        Private Const RootSecretLength As Integer = 32
        ''' <summary>
        ''' DecryptWithAesGcm compares the decoded NonceBase64 of slots and payloads against this
        ''' value. A nonce of any other length never reaches AesGcm.
        ''' </summary>
        Private Const NonceLength As Integer = 12
        ''' <summary>
        ''' Used for two checks: the GCM tag length in DecryptWithAesGcm, and the expected decoded
        ''' length of a PIN record's salt in HasCompleteLoginMaterial.
        ''' </summary>
        Private Const TagLength As Integer = 16
        ''' <summary>
        ''' Compared case-insensitively against MasterKeySlot.SlotType. The slot AAD is built from
        ''' the slot's stored SlotType, not from this constant, so the stored spelling is what the
        ''' GCM tag authenticates.
        ''' </summary>
        Private Const SlotTypeUsbKey As String = "UsbKey"
        ''' <summary>
        ''' Same role as SlotTypeUsbKey, for slots found in DeviceLoginSlots. A slot found there
        ''' whose SlotType differs is refused before any key is derived.
        ''' </summary>
        Private Const SlotTypeDeviceLogin As String = "DeviceLogin"
        ''' <summary>
        ''' TryGetVerifiedNowUtc trims the slot's mode before matching. A slot with no mode at all
        ''' is treated as having this value.
        ''' </summary>
        Private Const TimeModeUnlimited As String = "Unlimited"
        Private Const TimeModeSystemClock As String = "SystemClock"
        ''' <summary>
        ''' This is the only mode that asks public web servers for the time, taking it from their
        ''' Date header. If no server answers, the time check fails and that candidate is skipped.
        ''' </summary>
        Private Const TimeModeInternetRequired As String = "InternetRequired"
        ''' <summary>
        ''' Seconds for which one fetched internet time is reused.
        ''' </summary>
        Private Const InternetTimeCacheSeconds As Integer = 30

        ''' <summary>
        ''' Both cached fields are read and written only while holding this lock. A reader therefore
        ''' never pairs the time from one fetch with the fetch instant of another.
        ''' </summary>
        Private Shared ReadOnly InternetTimeCacheLock As New Object()
        ''' <summary>
        ''' DateTime.MinValue means nothing has been cached yet. The cache is used only when both
        ''' fields differ from it. The value is Shared, so all threads and calls share it for the
        ''' life of the process.
        ''' </summary>
        Private Shared CachedInternetNowUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Holds the local UtcNow taken when the cache was written. The 30-second age is measured
        ''' from this local timestamp, not from the server time stored beside it.
        ''' </summary>
        Private Shared CachedInternetFetchedAtUtc As DateTime = DateTime.MinValue

        ''' <summary>
        ''' All members are Shared, so no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolved once, when the type is first used. Later changes to HeimdallPaths are not seen
        ''' here.
        ''' </summary>
        Private Shared ReadOnly ProfilesFolder As String = HeimdallPaths.ProfilesDirectory

        ''' <summary>
        ''' Returns the envelopes of all profiles that can be read, without decrypting anything, so
        ''' no password is needed. Each envelope comes from the inspection path that
        ''' ProfilePasswordChangeService reports for the profile, the same path the candidate
        ''' searches and probes read.
        ''' </summary>
        Public Shared Function GetAvailableProfiles() As List(Of ProfileFileEnvelope)
            Dim result = New List(Of ProfileFileEnvelope)()

            ' The outer Try covers folder creation and the profile listing. If either fails, the
            ' envelopes collected so far are still returned, sorted.
            Try
                ' A missing profiles folder is created and treated as "no profiles yet".
                If Not Directory.Exists(ProfilesFolder) Then
                    Directory.CreateDirectory(ProfilesFolder)
                    Return result
                End If

                ' Profile paths come from ProfilePasswordChangeService rather than a raw directory
                ' listing. This listing and the candidate searches used by the key logins
                ' therefore see the same set of profiles.
                Dim profilePaths = ProfilePasswordChangeService.GetLoginProfilePaths(ProfilesFolder)

                For Each profilePath In profilePaths
                    Try
                        ' A profile whose inspection path is blank, or points to no file, is
                        ' skipped without counting as an error.
                        Dim inspectionPath = ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath)
                        If String.IsNullOrWhiteSpace(inspectionPath) OrElse Not File.Exists(inspectionPath) Then
                            Continue For
                        End If

                        ' Each profile is read separately, so one unreadable file does not hide
                        ' the others.
                        Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(inspectionPath)

                        ' A null envelope is dropped silently, the same way as an envelope whose
                        ' loading throws.
                        If envelope IsNot Nothing Then
                            result.Add(envelope)
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try

            ' Profiles without a DisplayName sort first.
            Return result _
                .OrderBy(Function(p) p.DisplayName) _
                .ToList()
        End Function

        ''' <summary>
        ''' String overload. It rejects null, empty and whitespace-only passwords, encodes the rest
        ''' as UTF-8 and passes them to the byte overload. Only the byte form is wiped afterwards;
        ''' the string itself stays as the caller passed it.
        ''' </summary>
        Public Shared Function LoginWithPassword(profilePath As String, password As String) As Boolean
            If String.IsNullOrWhiteSpace(password) Then
                Throw New ArgumentException("Passwort fehlt.", NameOf(password))
            End If

            Dim passwordBytes As Byte() = Nothing

            Try
                ' These UTF-8 bytes are exactly what the byte overload hands to LoadProfile.
                ' Another encoding here would present different key material for the same typed
                ' password.
                passwordBytes = Encoding.UTF8.GetBytes(password)
                Return LoginWithPassword(profilePath, passwordBytes)

            Finally
                ' The UTF-8 copy of the password is wiped even when the login throws.
                HeimdallCrypto.SecureZero(passwordBytes)
            End Try

        End Function

        ''' <summary>
        ''' Byte overload. It returns True only when the profile decrypts, a session is started and
        ''' any pending password-change recovery completes. Unlike the USB and device-key logins, it
        ''' gives callers no reason text: every failure, thrown or returned, becomes a plain False.
        ''' </summary>
        Public Shared Function LoginWithPassword(profilePath As String,
                                                 passwordBytes As Byte()
                                                 ) As Boolean

            ' The path is checked before the password, so a call with neither reports the missing
            ' path.
            If String.IsNullOrWhiteSpace(profilePath) Then
                Throw New ArgumentException("Profilpfad fehlt.", NameOf(profilePath))
            End If

            ' The byte overload only rejects null or empty input. Whitespace-only passwords are
            ' rejected in the string overload.
            If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then
                Throw New ArgumentException("Passwort fehlt.", NameOf(passwordBytes))
            End If

            ' profile, rootSecret and defaultFilePasswordBytes start as Nothing. After
            ' LoadProfile, the code hands rootSecret and defaultFilePasswordBytes to SetSession.
            ' Both buffers are wiped in Finally whether the login succeeds or fails.
            Dim profile As UserProfile = Nothing
            Dim rootSecret As Byte() = Nothing
            Dim defaultFilePasswordBytes As Byte() = Nothing
            ' Set by BeginPasswordChangeRecoveryForLogin and later read by
            ' FinishPasswordChangeRecoveryAfterLogin. It carries the recovery state across the
            ' decryption in between.
            Dim recoveryInfo As ProfilePasswordChangeRecoveryInfo = Nothing
            Dim failureReason As String = Nothing

            Try
                ' Recovery is prepared before the profile is loaded, so LoadProfile sees the
                ' restored file.
                If Not BeginPasswordChangeRecoveryForLogin(profilePath, recoveryInfo, failureReason) Then
                    ' A refused recovery ends the login before the profile file is read at all.
                    ' The user has already seen an error dialog from the recovery step.
                    Return False
                End If

                profile = ProfileFileService.LoadProfile(
                    profilePath,
                    passwordBytes,
                    rootSecret,
                    defaultFilePasswordBytes
                )

                ' A null profile ends the attempt without starting a session. Any recovery
                ' prepared above is then not completed by this call.
                If profile Is Nothing Then
                    Return False
                End If

                ' The session is set first and recovery is completed second. The USB and
                ' device-key logins use the same order.
                SessionManager.SetSession(
                    profile,
                    rootSecret,
                    profilePath,
                    defaultFilePasswordBytes
                )

                If Not FinishPasswordChangeRecoveryAfterLogin(recoveryInfo, failureReason) Then
                    ' Clearing the session again keeps a profile whose recovery could not be
                    ' finished from staying open. The reason passed is Logout, the same one an
                    ' ordinary logout uses.
                    SessionManager.Clear(SessionEndReason.Logout)
                    Return False
                End If

                Return True

            Catch
                ' Every exception ends as False and the exception itself is discarded, including
                ' decryption errors, errors from LoadProfile and errors from the recovery steps.
                Return False

            Finally
                HeimdallCrypto.SecureZero(rootSecret)
                HeimdallCrypto.SecureZero(defaultFilePasswordBytes)
            End Try

        End Function

        ''' <summary>
        ''' Convenience overload for callers that need only success or failure. The failure text is
        ''' computed but thrown away.
        ''' </summary>
        Public Shared Function LoginWithUsbKey(usbKeyFilePath As String) As Boolean
            Dim ignoredFailureReason As String = Nothing
            Return LoginWithUsbKey(usbKeyFilePath, ignoredFailureReason)
        End Function

        ''' <summary>
        ''' Tries each candidate profile linked to the USB key file, in the order the search
        ''' returned them, and stops at the first one that fully logs in. Problems with single
        ''' candidates are collected in lastFailure. A recovery failure, a PIN exception or a
        ''' recovery finish that fails ends the loop at once. The final reason reaches the caller
        ''' through failureReason.
        ''' </summary>
        Public Shared Function LoginWithUsbKey(usbKeyFilePath As String,
                                               ByRef failureReason As String
                                               ) As Boolean

            ' Cleared first, so a value left over from the caller is never returned together with
            ' a failure that sets no text of its own.
            failureReason = Nothing

            If String.IsNullOrWhiteSpace(usbKeyFilePath) Then
                failureReason = "USB-Key-Dateipfad fehlt."
                Return False
            End If

            ' A missing file is reported here with a specific message, before any read is
            ' attempted.
            If Not File.Exists(usbKeyFilePath) Then
                failureReason = "USB-Key-Datei wurde nicht gefunden."
                Return False
            End If

            Dim usbKey As HeimdallUsbKeyFile = Nothing
            Dim usbSecret As Byte() = Nothing
            Dim usbHardwareIdentityBytes As Byte() = Nothing
            Dim slotKdfInputBytes As Byte() = Nothing
            Dim slotKey As Byte() = Nothing
            Dim payloadBytes As Byte() = Nothing
            Dim defaultFilePasswordBytes As Byte() = Nothing
            Dim payloadKey As Byte() = Nothing
            Dim slotSalt As Byte() = Nothing

            Try
                ' LoadUsbKeyFile throws on unreadable files and malformed JSON. Those errors reach
                ' the outer generic catch, and their message becomes failureReason. Nothing is
                ' returned only when the JSON content itself is null.
                usbKey = LoadUsbKeyFile(usbKeyFilePath)
                If usbKey Is Nothing Then
                    failureReason = "USB-Key-Datei konnte nicht gelesen werden."
                    Return False
                End If

                ' The magic marker is compared case-sensitively. Any other value is rejected
                ' before any secret is decoded.
                If Not String.Equals(usbKey.Magic, "HEIMDALL_USB_KEY", StringComparison.Ordinal) Then
                    failureReason = "Ungültige USB-Key-Datei."
                    Return False
                End If

                ' KeyId is the only link between the file and a slot. Without it, no candidate
                ' search or slot lookup could match.
                If String.IsNullOrWhiteSpace(usbKey.KeyId) Then
                    failureReason = "USB-Key-Datei enthält keine KeyId."
                    Return False
                End If

                If String.IsNullOrWhiteSpace(usbKey.UsbSecretBase64) Then
                    failureReason = "USB-Key-Datei enthält kein USB-Secret."
                    Return False
                End If

                ' Invalid Base64 throws FormatException here. The outer catch turns it into the
                ' key file's Base64 message.
                usbSecret = Convert.FromBase64String(usbKey.UsbSecretBase64)

                ' The root of the key file's own path selects the drive whose hardware identity is
                ' read. A relative path has an empty root and fails at this point.
                Dim usbDriveRoot = Path.GetPathRoot(usbKeyFilePath)
                If String.IsNullOrWhiteSpace(usbDriveRoot) Then
                    failureReason = "USB-Laufwerk konnte nicht ermittelt werden."
                    Return False
                End If

                usbHardwareIdentityBytes = UsbHardwareIdentityService.GetUsbHardwareIdentityBytes(usbDriveRoot)
                ' BuildUsbSlotKdfInput throws when the hardware identity is empty. The whole
                ' attempt then ends in the outer catch with that message, whether or not any slot
                ' requires hardware binding.
                slotKdfInputBytes = BuildUsbSlotKdfInput(usbSecret, usbHardwareIdentityBytes)

                ' Candidates are found from the inspection envelopes, before any recovery has run.
                ' Each one is read again from its real path inside the loop.
                Dim candidateProfiles As List(Of String) = FindCandidateProfileFiles(usbKey)
                ' No candidates can mean any of these: no profile holds a matching USB slot, the
                ' profiles folder is missing, or every envelope failed to load. All three give the
                ' same message.
                If candidateProfiles.Count = 0 Then
                    failureReason = "Kein passendes Profil gefunden."
                    Return False
                End If

                ' TryGetVerifiedNowUtc assigns nowUtc again for each candidate, because every slot
                ' carries its own time mode. For InternetRequired slots, nowUtc may be a cached
                ' server time.
                Dim nowUtc As DateTime
                ' Records the reason the most recent candidate was rejected. Only the last
                ' rejection survives, so with several failing candidates the user sees the reason
                ' for the final one.
                Dim lastFailure As String = Nothing

                ' Buffers from the previous candidate are wiped and cleared first. A failed
                ' attempt then leaves no key material behind, and the Finally block only has to
                ' wipe the last candidate's buffers.
                For Each profilePath In candidateProfiles
                    SecureZeroSafe(slotKey)
                    SecureZeroSafe(payloadBytes)
                    SecureZeroSafe(defaultFilePasswordBytes)
                    SecureZeroSafe(payloadKey)
                    SecureZeroSafe(slotSalt)
                    slotKey = Nothing
                    payloadBytes = Nothing
                    defaultFilePasswordBytes = Nothing
                    payloadKey = Nothing
                    slotSalt = Nothing

                    Try
                        Dim recoveryInfo As ProfilePasswordChangeRecoveryInfo = Nothing
                        Dim recoveryFailureReason As String = Nothing
                        ' A recovery problem on any candidate ends the whole login. The remaining
                        ' candidates are not tried, because the profile state is then uncertain.
                        If Not BeginPasswordChangeRecoveryForLogin(profilePath, recoveryInfo, recoveryFailureReason) Then
                            failureReason = If(String.IsNullOrWhiteSpace(recoveryFailureReason),
                                               "Passwortwechsel-Wiederherstellung fehlgeschlagen.",
                                               recoveryFailureReason)
                            Return False
                        End If

                        ' The envelope is read from the real profile path only after recovery has
                        ' been prepared, so it reflects the restored state. The probes read the
                        ' inspection path instead.
                        Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(profilePath)
                        ' A candidate whose real file has no USB slots is skipped without setting
                        ' lastFailure, so an earlier candidate's reason is not overwritten.
                        If envelope Is Nothing OrElse envelope.UsbKeySlots Is Nothing Then
                            Continue For
                        End If

                        ' The ProfileId is checked again, this time against the real envelope. The
                        ' candidate search compared it only against the inspection copy.
                        If Not String.IsNullOrWhiteSpace(usbKey.ProfileId) AndAlso
                           Not String.Equals(envelope.ProfileId, usbKey.ProfileId, StringComparison.Ordinal) Then
                            Continue For
                        End If

                        ' If several slots share a KeyId, only the first non-null one is
                        ' considered.
                        Dim unlockedSlot As MasterKeySlot = envelope.UsbKeySlots _
                            .FirstOrDefault(Function(s) s IsNot Nothing AndAlso
                                                        String.Equals(s.KeyId, usbKey.KeyId, StringComparison.OrdinalIgnoreCase))

                        If unlockedSlot Is Nothing Then
                            Continue For
                        End If

                        ' The slot was taken from UsbKeySlots, yet its own SlotType must still
                        ' read UsbKey. The stored type also becomes part of the slot AAD used when
                        ' the slot is opened.
                        If Not String.Equals(unlockedSlot.SlotType, AuthenticationService.SlotTypeUsbKey, StringComparison.OrdinalIgnoreCase) Then
                            lastFailure = "Der gefundene Slot ist kein USB-Key-Slot."
                            Continue For
                        End If

                        ' In InternetRequired mode this fails when offline. The reason set here is
                        ' kept in lastFailure, and the next candidate is tried.
                        If Not TryGetVerifiedNowUtc(unlockedSlot, nowUtc, lastFailure, allowInternetTime:=True) Then
                            Continue For
                        End If

                        ' Revocation, the enabled flag, the validity window, inactivity and
                        ' completeness are all checked here, before any memory-hard key derivation
                        ' is started.
                        If Not IsUsbSlotUsable(unlockedSlot, nowUtc, lastFailure) Then
                            Continue For
                        End If

                        If unlockedSlot.UsbHardwareBindingRequired Then
                            If usbHardwareIdentityBytes Is Nothing OrElse usbHardwareIdentityBytes.Length = 0 Then
                                lastFailure = "USB-Hardwarekennung konnte nicht gelesen werden."
                                Continue For
                            End If
                        End If

                        ' HasCompleteLoginMaterial only checked that SaltBase64 is not blank.
                        ' Malformed Base64 throws FormatException here, which the per-candidate
                        ' generic catch records as lastFailure; the outer Base64 handler is not
                        ' reached.
                        slotSalt = Convert.FromBase64String(unlockedSlot.SaltBase64)

                        ' The KDF cost settings come from the slot itself, so slots can differ in
                        ' memory, iterations and parallelism. The derived bytes are used as the
                        ' slot key inside the OpenForLogin callback. The secret that slot releases
                        ' is what decrypts the payload.
                        payloadKey = KeyDerivationService.DeriveKey(
                                slotKdfInputBytes,
                                slotSalt,
                                unlockedSlot.KdfMemoryKiB,
                                unlockedSlot.KdfIterations,
                                unlockedSlot.KdfParallelism
                                )

                        ' The PIN handling wraps the actual slot opening. The USB-derived key is
                        ' used only inside the callback that SlotPinService invokes.
                        slotKey =
                            SlotPinService.OpenForLogin(
                                profilePath,
                                envelope,
                                unlockedSlot,
                                Function(openedSlot) OpenSecretWithUsbSlot(envelope.ProfileId, openedSlot, payloadKey)
                            )

                        ' slotKey now holds the secret released from the slot. DecryptPayload
                        ' requires it to be exactly 32 bytes and binds the ciphertext to the
                        ' envelope's ProfileId through the AAD.
                        payloadBytes = DecryptPayload(envelope, slotKey)

                        ' The payload JSON is parsed with the same case-insensitive options as the
                        ' key files. A JSON error reaches the generic per-candidate catch and
                        ' becomes lastFailure.
                        Dim payload = JsonSerializer.Deserialize(
                        Of ProfilePayload)(
                        Encoding.UTF8.GetString(payloadBytes),
                        CreateJsonOptions()
                        )

                        If payload Is Nothing Then
                            lastFailure = "Profil-Payload konnte nicht gelesen werden."
                            Continue For
                        End If

                        ' The id stored inside the decrypted payload must match the envelope's id.
                        ' Otherwise the candidate is skipped.
                        If Not String.Equals(payload.ProfileId, envelope.ProfileId, StringComparison.Ordinal) Then
                            lastFailure = "Profil-Payload gehört nicht zu diesem Profil."
                            Continue For
                        End If

                        If payload.DefaultFilePasswordBytes IsNot Nothing AndAlso
                       payload.DefaultFilePasswordBytes.Length > 0 Then
                            ' The array is cloned, so wiping defaultFilePasswordBytes in the
                            ' Finally block leaves the deserialized payload's array untouched.
                            defaultFilePasswordBytes = CType(payload.DefaultFilePasswordBytes.Clone(), Byte())
                        End If

                        ' Only a few payload fields are copied into the UserProfile. The converter
                        ' would throw on null, but the check above has already excluded that.
                        Dim profile = ConvertPayloadToUserProfile(payload)

                        ' Stamping LastSeenUtc restarts the inactivity countdown. The time used
                        ' comes from the slot's own time mode. The envelope is saved before the
                        ' session starts, so the stamp persists even if the recovery finish below
                        ' ends the session.
                        unlockedSlot.LastSeenUtc = nowUtc
                        unlockedSlot.UpdatedAtUtc = nowUtc
                        ' All four stamps get the same verified instant, so for InternetRequired
                        ' slots they hold server time rather than the local clock. None of these
                        ' fields is part of the payload or slot AAD, so changing them does not
                        ' break later decryption.
                        envelope.LastLoginUtc = nowUtc
                        envelope.UpdatedAtUtc = nowUtc

                        ' The envelope is written back to the real profile path; only clear-text
                        ' metadata has changed. A failed save is caught per candidate and the next
                        ' candidate is tried, without a session having been started.
                        ProfileFileService.SaveEnvelope(profilePath, envelope)

                        ' slotKey here is the released profile secret. The Finally block wipes it
                        ' once this method returns.
                        SessionManager.SetSession(
                            profile,
                            slotKey,
                            profilePath,
                            defaultFilePasswordBytes
                        )

                        ' Vault recovery needs the session, so it runs after SetSession. If it
                        ' fails, the session is cleared again and the login counts as failed.
                        If Not FinishPasswordChangeRecoveryAfterLogin(recoveryInfo, recoveryFailureReason) Then
                            SessionManager.Clear(SessionEndReason.Logout)
                            failureReason = If(String.IsNullOrWhiteSpace(recoveryFailureReason),
                                               "Passwortwechsel-Wiederherstellung fehlgeschlagen.",
                                               recoveryFailureReason)
                            Return False
                        End If

                        ' Explicitly Nothing on success, so callers can rely on an empty reason
                        ' whenever True is returned.
                        failureReason = Nothing
                        Return True

                    Catch ex As SlotPinException
                        ' A PIN error ends the whole login instead of moving on to the next
                        ' candidate, and its message is passed on unchanged.
                        failureReason = ex.Message
                        Return False

                    Catch ex As CryptographicException

                        ' A wrong USB secret, another drive's identity, altered slot data or an
                        ' altered payload all produce this same text, because a GCM tag mismatch
                        ' cannot tell these causes apart.
                        lastFailure = "USB-Key passt nicht zu diesem Profil oder der Slot wurde verändert."

                    Catch ex As Exception
                        ' Any other error keeps its raw message. A later candidate can replace it.
                        lastFailure = ex.Message

                    End Try
                Next

                failureReason = If(String.IsNullOrWhiteSpace(lastFailure),
                                   "Kein passender USB-Slot gefunden.",
                                   lastFailure
                                   )

                Return False

            Catch ex As FormatException
                ' Reached only for Base64 errors in the key file itself. Base64 errors in slot or
                ' payload fields are caught per candidate instead.
                failureReason = "USB-Key-Datei enthält ungültige Base64-Daten."
                Return False

            Catch ex As Exception
                ' This also covers the ArgumentException from BuildUsbSlotKdfInput and any error
                ' raised while listing profiles, because the USB candidate search does not catch
                ' that.
                failureReason = ex.Message
                Return False

            Finally
                SecureZeroSafe(usbSecret)
                SecureZeroSafe(usbHardwareIdentityBytes)
                SecureZeroSafe(slotKdfInputBytes)
                SecureZeroSafe(slotKey)
                SecureZeroSafe(payloadBytes)
                SecureZeroSafe(defaultFilePasswordBytes)
                SecureZeroSafe(payloadKey)
                SecureZeroSafe(slotSalt)
            End Try

        End Function

        ''' <summary>
        ''' This never writes files, starts a session or runs password-change recovery. It only
        ''' reports what a login would find.
        ''' </summary>
        Public Shared Function ProbeUsbKey(usbKeyFilePath As String) As UsbKeyProbeResult
            ' The result starts with placeholder texts that the code after the loop recognises by
            ' exact value. Changing a placeholder here means changing those comparisons as well.
            Dim result As New UsbKeyProbeResult With {
                .UsbKeyFilePath = usbKeyFilePath,
                .DriveRoot = If(String.IsNullOrWhiteSpace(usbKeyFilePath), String.Empty, Path.GetPathRoot(usbKeyFilePath)),
                .StatusText = "Nicht geprüft",
                .HardwareStatusText = "Hardwarebindung nicht geprüft",
                .KeepAliveStatusText = "Keepalive nicht geprüft"
            }

            Dim usbKey As HeimdallUsbKeyFile = Nothing
            Dim usbSecret As Byte() = Nothing
            Dim usbHardwareIdentityBytes As Byte() = Nothing
            Dim slotKdfInputBytes As Byte() = Nothing
            Dim openedSecret As Byte() = Nothing
            Dim slotKey As Byte() = Nothing
            Dim slotSalt As Byte() = Nothing

            Try
                ' A blank path and a missing file get the same message here. The login reports
                ' them separately.
                If String.IsNullOrWhiteSpace(usbKeyFilePath) OrElse Not File.Exists(usbKeyFilePath) Then
                    result.StatusText = "Keine Heimdall-USB-Key-Datei gefunden"
                    Return result
                End If

                ' Read errors and malformed JSON go to the outer generic catch, whose message
                ' becomes StatusText.
                usbKey = LoadUsbKeyFile(usbKeyFilePath)

                If usbKey Is Nothing OrElse Not String.Equals(usbKey.Magic, "HEIMDALL_USB_KEY", StringComparison.Ordinal) Then
                    result.StatusText = "Ungültige USB-Key-Datei"
                    Return result
                End If

                ' The file is marked valid once its magic matches, even if KeyId or secret then
                ' turn out to be missing.
                result.IsKeyFileValid = True
                ' The key file's Label is only a fallback. A linked slot's own Label replaces it
                ' below.
                result.KeyId = usbKey.KeyId
                result.Label = usbKey.Label

                If String.IsNullOrWhiteSpace(usbKey.KeyId) Then
                    result.StatusText = "USB-Key-Datei enthält keine KeyId"
                    Return result
                End If

                If String.IsNullOrWhiteSpace(usbKey.UsbSecretBase64) Then
                    result.StatusText = "USB-Key-Datei enthält kein USB-Secret"
                    Return result
                End If

                usbSecret = Convert.FromBase64String(usbKey.UsbSecretBase64)

                Dim usbDriveRoot = Path.GetPathRoot(usbKeyFilePath)

                If String.IsNullOrWhiteSpace(usbDriveRoot) Then
                    result.StatusText = "USB-Laufwerk konnte nicht ermittelt werden"
                    Return result
                End If

                usbHardwareIdentityBytes = UsbHardwareIdentityService.GetUsbHardwareIdentityBytes(usbDriveRoot)
                ' This throws when no hardware identity could be read, ending the whole probe in
                ' the generic catch, even for slots that need no binding. The login behaves the
                ' same way.
                slotKdfInputBytes = BuildUsbSlotKdfInput(usbSecret, usbHardwareIdentityBytes)

                ' If listing the profiles fails, the exception reaches the outer catch and its
                ' message becomes the status. There is no separate "search incomplete" state as in
                ' the device-key probe.
                Dim candidateProfiles As List(Of String) = FindCandidateProfileFiles(usbKey)

                If candidateProfiles.Count = 0 Then
                    result.StatusText = "Nicht mit einem lokalen Profil verknüpft"
                    result.HardwareStatusText = "Keine Slotprüfung möglich"
                    Return result
                End If

                Dim nowUtc As DateTime
                Dim lastReason As String = Nothing

                ' Each candidate may overwrite fields of the result. If the loop ends without
                ' returning, the fields show what the candidates that set them last left behind.
                For Each profilePath In candidateProfiles
                    SecureZeroSafe(openedSecret)
                    SecureZeroSafe(slotKey)
                    SecureZeroSafe(slotSalt)
                    openedSecret = Nothing
                    slotKey = Nothing
                    slotSalt = Nothing

                    Try
                        ' The probe reads only the inspection path and never runs recovery. Unlike
                        ' the login, it does not check the ProfileId again, because the candidate
                        ' search already did so on this same file.
                        Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath))

                        If envelope Is Nothing OrElse envelope.UsbKeySlots Is Nothing Then
                            Continue For
                        End If

                        Dim unlockedSlot As MasterKeySlot = envelope.UsbKeySlots _
                            .FirstOrDefault(Function(s) s IsNot Nothing AndAlso
                                                        String.Equals(s.KeyId, usbKey.KeyId, StringComparison.OrdinalIgnoreCase))

                        If unlockedSlot Is Nothing Then
                            Continue For
                        End If

                        result.Label = If(Not String.IsNullOrWhiteSpace(unlockedSlot.Label), unlockedSlot.Label, usbKey.Label)
                        ' Set as soon as a slot with the KeyId exists, even if that slot later
                        ' turns out to be unusable or to have the wrong type.
                        result.IsLinkedToProfile = True
                        result.HardwareBindingRequired = unlockedSlot.UsbHardwareBindingRequired
                        result.ProfilePath = profilePath
                        result.ProfileId = envelope.ProfileId

                        ' The display name falls back to the stored profile name, then to the
                        ' profile file name without its extension.
                        result.ProfileName =
                            If(Not String.IsNullOrWhiteSpace(envelope.DisplayName),
                               envelope.DisplayName,
                               If(Not String.IsNullOrWhiteSpace(envelope.ProfileName),
                                  envelope.ProfileName,
                                  Path.GetFileNameWithoutExtension(profilePath)
                                  )
                               )

                        If Not String.Equals(unlockedSlot.SlotType, AuthenticationService.SlotTypeUsbKey, StringComparison.OrdinalIgnoreCase) Then
                            lastReason = "Gefundener Slot ist kein USB-Key-Slot"
                            result.StatusText = lastReason
                            Continue For
                        End If

                        If Not TryGetVerifiedNowUtc(unlockedSlot, nowUtc, lastReason, allowInternetTime:=True) Then
                            result.StatusText = lastReason
                            result.HardwareStatusText = "Nicht geprüft"
                            result.KeepAliveStatusText = "Keepalive nicht geprüft"
                            Continue For
                        End If

                        ' The keepalive text is computed with the verified time, so for
                        ' InternetRequired slots it reflects server time rather than the local
                        ' clock.
                        result.KeepAliveStatusText = BuildKeepAliveStatusText(unlockedSlot, nowUtc)

                        If Not IsUsbSlotUsable(unlockedSlot, nowUtc, lastReason) Then
                            result.StatusText = lastReason
                            result.HardwareStatusText = "Nicht geprüft"
                            result.KeepAliveStatusText = BuildKeepAliveStatusText(unlockedSlot, nowUtc)
                            Continue For
                        End If

                        ' Usable means only that the policy checks passed. Whether the key
                        ' actually opens the slot is decided further down.
                        result.IsSlotUsable = True

                        If unlockedSlot.UsbHardwareBindingRequired Then
                            If usbHardwareIdentityBytes Is Nothing OrElse
                           usbHardwareIdentityBytes.Length = 0 Then
                                result.StatusText = "USB-Hardwarekennung konnte nicht gelesen werden"
                                result.HardwareStatusText = "Hardwarebindung konnte nicht geprüft werden"
                                result.HardwareBindingFailed = True
                                result.HardwareSecurityWarning = False
                                Continue For
                            End If

                        End If

                        ' For PIN slots the probe stops before deriving any key. Hardware binding
                        ' and key correctness are only checked during the PIN login itself.
                        ' CanLogin stays false while BlockingReason returns a reason.
                        If SlotPinService.HasPin(unlockedSlot) Then
                            ' For a PIN slot the probe derives no key at all, so a mismatched
                            ' drive is not detected here.
                            Dim blockingReason = SlotPinService.BlockingReason(unlockedSlot)
                            result.RequiresPin = True
                            result.CanLogin = blockingReason Is Nothing
                            result.StatusText = If(blockingReason, "PIN erforderlich")
                            result.HardwareStatusText = "Schlüsselprüfung erfolgt bei der PIN-Anmeldung"
                            result.HardwareBindingFailed = False
                            result.HardwareSecurityWarning = False
                            Return result
                        End If

                        ' A malformed salt here is caught by the per-candidate generic catch and
                        ' becomes the status text. The outer FormatException handler is not
                        ' reached.
                        slotSalt = Convert.FromBase64String(unlockedSlot.SaltBase64)

                        slotKey = KeyDerivationService.DeriveKey(
                        slotKdfInputBytes,
                        slotSalt,
                        unlockedSlot.KdfMemoryKiB,
                        unlockedSlot.KdfIterations,
                        unlockedSlot.KdfParallelism
                        )

                        ' Opening the slot is the actual test: the GCM tag only verifies when the
                        ' USB secret, the drive identity and the slot data all match. The opened
                        ' secret is discarded and no payload is decrypted.
                        openedSecret = OpenSecretWithUsbSlot(
                            envelope.ProfileId,
                            unlockedSlot,
                            slotKey
                            )

                        ' CanLogin is reported without decrypting the payload or running recovery,
                        ' so a login can still fail after a positive probe.
                        result.CanLogin = True
                        result.StatusText = "Gültig - Schnelllogin möglich"
                        result.HardwareStatusText = If(unlockedSlot.UsbHardwareBindingRequired,
                                                       "Hardwarebindung bestanden",
                                                       "Keine Hardwarebindung erforderlich")
                        result.HardwareBindingFailed = False
                        result.HardwareSecurityWarning = False
                        Return result

                    Catch ex As CryptographicException
                        ' A CryptographicException does not end the loop. A later candidate can
                        ' still succeed and reset these flags; if none does, the warning stays set
                        ' in the result.
                        result.HardwareBindingFailed = True
                        result.HardwareSecurityWarning = True
                        result.StatusText = "USB-Key passt nicht zu diesem Stick"
                        result.HardwareStatusText = "Hardwarebindung fehlgeschlagen"

                    Catch ex As Exception
                        ' Any other error leaves only its message. The hardware flags from earlier
                        ' candidates stay as they were.
                        lastReason = ex.Message
                        result.StatusText = lastReason

                    End Try
                Next

                ' Only the initial placeholder is replaced here. Status text set by a specific
                ' candidate is kept.
                If String.IsNullOrWhiteSpace(result.StatusText) OrElse result.StatusText = "Nicht geprüft" Then
                    result.StatusText = If(String.IsNullOrWhiteSpace(lastReason), "Kein passender USB-Slot gefunden", lastReason)
                End If

                If String.IsNullOrWhiteSpace(result.HardwareStatusText) OrElse result.HardwareStatusText = "Hardwarebindung nicht geprüft" Then
                    result.HardwareStatusText = If(result.HardwareBindingFailed, "Hardwarebindung fehlgeschlagen", "Hardwarebindung nicht geprüft")
                End If

                Return result

            Catch ex As FormatException
                ' Only Base64 errors in the key file's own secret arrive here.
                result.StatusText = "USB-Key-Datei enthält ungültige Base64-Daten"
                result.HardwareStatusText = "Nicht geprüft"
                Return result

            Catch ex As Exception
                result.StatusText = ex.Message
                result.HardwareStatusText = "Nicht geprüft"
                Return result

            Finally
                SecureZeroSafe(usbSecret)
                SecureZeroSafe(usbHardwareIdentityBytes)
                SecureZeroSafe(slotKdfInputBytes)
                SecureZeroSafe(openedSecret)
                SecureZeroSafe(slotKey)
                SecureZeroSafe(slotSalt)
            End Try

        End Function

        ''' <summary>
        ''' Without a path, the most recently written device key file is probed.
        ''' </summary>
        Public Shared Function ProbeDeviceKey(Optional deviceKeyFilePath As String = Nothing) As DeviceKeyProbeResult
            ' Like ProbeUsbKey, it writes no files and runs no recovery. It also reports whether
            ' the key is orphaned, meaning no profile, or no matching device slot, holds it any
            ' more.
            Dim result As New DeviceKeyProbeResult With {
                .DeviceKeyFilePath = deviceKeyFilePath,
                .StatusText = "Nicht geprüft",
                .HardwareStatusText = "Rechnerbindung nicht geprüft",
                .KeepAliveStatusText = "Keepalive nicht geprüft"
            }

            Dim deviceKey As HeimdallDeviceKeyFile = Nothing
            Dim deviceSecret As Byte() = Nothing
            Dim deviceIdentityBytes As Byte() = Nothing
            Dim slotKdfInputBytes As Byte() = Nothing
            Dim openedSecret As Byte() = Nothing
            Dim slotKey As Byte() = Nothing
            Dim slotSalt As Byte() = Nothing

            Try
                ' A blank path falls back to the newest device.hdk, and the path actually used is
                ' written back into the result.
                If String.IsNullOrWhiteSpace(deviceKeyFilePath) Then
                    deviceKeyFilePath = FindFirstDeviceKeyFile()
                    result.DeviceKeyFilePath = deviceKeyFilePath
                End If

                If String.IsNullOrWhiteSpace(deviceKeyFilePath) OrElse Not File.Exists(deviceKeyFilePath) Then
                    result.StatusText = "Kein lokaler Geräte-Login eingerichtet"
                    Return result
                End If

                deviceKey = LoadDeviceKeyFile(deviceKeyFilePath)

                If deviceKey Is Nothing OrElse Not String.Equals(deviceKey.Magic, "HEIMDALL_DEVICE_KEY", StringComparison.Ordinal) Then
                    result.StatusText = "Ungültige Geräte-Key-Datei"
                    Return result
                End If

                ' The profile id and name from the key file are shown even when no profile is
                ' found. A loaded envelope replaces them further down.
                result.KeyId = deviceKey.KeyId
                result.Label = deviceKey.Label
                result.ProfileId = deviceKey.ProfileId
                result.ProfileName = deviceKey.ProfileName

                If String.IsNullOrWhiteSpace(deviceKey.KeyId) Then
                    result.StatusText = "Geräte-Key-Datei enthält keine KeyId"
                    Return result
                End If

                If String.IsNullOrWhiteSpace(deviceKey.DeviceSecretBase64) Then
                    result.StatusText = "Geräte-Key-Datei enthält kein Secret"
                    Return result
                End If

                deviceSecret = Convert.FromBase64String(deviceKey.DeviceSecretBase64)
                ' Unlike the USB probe, the file is marked valid only after its secret decodes, so
                ' a file with broken Base64 is never reported as valid.
                result.IsKeyFileValid = True

                ' The computer's hardware identity is read on every call. An empty identity makes
                ' BuildDeviceLoginSlotKdfInput throw, and the probe ends in the generic catch.
                deviceIdentityBytes = GetLocalDeviceIdentityBytes()
                slotKdfInputBytes = BuildDeviceLoginSlotKdfInput(deviceSecret, deviceIdentityBytes)

                ' This flag separates "could not check" from "really orphaned". A key is only
                ' reported as orphaned when the profile search ran without errors.
                Dim candidateSearchHadErrors As Boolean = False
                Dim candidateProfiles As List(Of String) = FindCandidateProfileFiles(deviceKey, candidateSearchHadErrors)

                If candidateProfiles.Count = 0 Then
                    If candidateSearchHadErrors Then
                        result.StatusText = "Profilzuordnung konnte nicht vollständig geprüft werden"
                    Else
                        result.IsOrphaned = True
                        ' Without a ProfileId the key could only be matched through slots, so the
                        ' message speaks of a missing link rather than a missing profile.
                        result.StatusText = If(String.IsNullOrWhiteSpace(deviceKey.ProfileId),
                                           "Nicht mit einem lokalen Profil verknüpft",
                                           "Zugehöriges Profil nicht gefunden")
                    End If

                    Return result
                End If

                Dim nowUtc As DateTime
                Dim lastReason As String = Nothing

                ' Same per-candidate buffer reset as in the USB probe, so only the last
                ' candidate's buffers reach the Finally block.
                For Each profilePath In candidateProfiles
                    SecureZeroSafe(openedSecret)
                    SecureZeroSafe(slotKey)
                    SecureZeroSafe(slotSalt)
                    openedSecret = Nothing
                    slotKey = Nothing
                    slotSalt = Nothing

                    Try
                        Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath))

                        If envelope Is Nothing Then
                            Continue For
                        End If

                        ' Set as soon as any candidate envelope loads, even if its device slot
                        ' later turns out to be missing.
                        result.IsProfileFileFound = True
                        result.ProfilePath = profilePath
                        result.ProfileId = envelope.ProfileId

                        result.ProfileName =
                        If(Not String.IsNullOrWhiteSpace(envelope.DisplayName),
                           envelope.DisplayName,
                           If(Not String.IsNullOrWhiteSpace(envelope.ProfileName),
                              envelope.ProfileName,
                              Path.GetFileNameWithoutExtension(profilePath)
                              )
                           )

                        ' When the key file names a ProfileId, the candidate search matches by
                        ' that id alone. The profile can therefore be found while its device slot
                        ' is missing, and that case is reported here.
                        If envelope.DeviceLoginSlots Is Nothing Then
                            result.IsOrphaned = True
                            lastReason = "Profil vorhanden, aber keine Geräte-Login-Slots gespeichert"
                            result.StatusText = lastReason
                            Continue For
                        End If

                        Dim unlockedSlot As MasterKeySlot = envelope.DeviceLoginSlots _
                    .FirstOrDefault(Function(s) s IsNot Nothing AndAlso
                                                String.Equals(s.KeyId, deviceKey.KeyId, StringComparison.OrdinalIgnoreCase))

                        If unlockedSlot Is Nothing Then
                            result.IsOrphaned = True
                            lastReason = "Profil vorhanden, Geräte-Login-Slot fehlt"
                            result.StatusText = lastReason
                            Continue For
                        End If

                        result.Label = If(Not String.IsNullOrWhiteSpace(unlockedSlot.Label), unlockedSlot.Label, deviceKey.Label)
                        ' A later candidate that has the slot clears the orphaned mark set by an
                        ' earlier one.
                        result.IsOrphaned = False
                        result.IsLinkedToProfile = True

                        If Not String.Equals(unlockedSlot.SlotType, AuthenticationService.SlotTypeDeviceLogin, StringComparison.OrdinalIgnoreCase) Then
                            lastReason = "Gefundener Slot ist kein Geräte-Login-Slot"
                            result.StatusText = lastReason
                            Continue For
                        End If

                        If Not TryGetVerifiedNowUtc(unlockedSlot, nowUtc, lastReason, allowInternetTime:=True) Then
                            result.StatusText = lastReason
                            result.KeepAliveStatusText = "Keepalive nicht geprüft"
                            Continue For
                        End If

                        result.KeepAliveStatusText = BuildKeepAliveStatusText(unlockedSlot, nowUtc)

                        If Not IsDeviceLoginSlotUsable(unlockedSlot, nowUtc, lastReason) Then
                            result.StatusText = lastReason
                            result.KeepAliveStatusText = BuildKeepAliveStatusText(unlockedSlot, nowUtc)
                            Continue For
                        End If

                        result.IsSlotUsable = True

                        ' Same PIN handling as in the USB probe. No key is derived, so the
                        ' computer binding is not checked by the probe.
                        If SlotPinService.HasPin(unlockedSlot) Then
                            Dim blockingReason = SlotPinService.BlockingReason(unlockedSlot)
                            result.RequiresPin = True
                            result.CanLogin = blockingReason Is Nothing
                            result.StatusText = If(blockingReason, "PIN erforderlich")
                            result.HardwareStatusText = "Schlüsselprüfung erfolgt bei der PIN-Anmeldung"
                            result.HardwareBindingFailed = False
                            result.HardwareSecurityWarning = False
                            Return result
                        End If

                        slotSalt = Convert.FromBase64String(unlockedSlot.SaltBase64)

                        slotKey = KeyDerivationService.DeriveKey(
                            slotKdfInputBytes,
                            slotSalt,
                            unlockedSlot.KdfMemoryKiB,
                            unlockedSlot.KdfIterations,
                            unlockedSlot.KdfParallelism
                            )

                        ' Decrypting the slot checks the device secret, the computer identity and
                        ' the slot data together through one GCM tag.
                        openedSecret = OpenSecretWithDeviceLoginSlot(
                            envelope.ProfileId,
                            unlockedSlot,
                            slotKey
                            )

                        result.CanLogin = True
                        result.StatusText = "Gültig - Geräte-Login möglich"
                        ' Device slots have no "no binding required" case: the computer identity
                        ' is always part of the KDF input.
                        result.HardwareStatusText = "Rechnerbindung bestanden"
                        result.HardwareBindingFailed = False
                        result.HardwareSecurityWarning = False
                        Return result

                    Catch ex As CryptographicException
                        result.HardwareBindingFailed = True
                        result.HardwareSecurityWarning = True
                        result.StatusText = "Geräte-Key passt nicht zu diesem Profil oder Gerät"
                        result.HardwareStatusText = "Rechnerbindung fehlgeschlagen"

                    Catch ex As Exception
                        lastReason = ex.Message
                        result.StatusText = lastReason

                    End Try
                Next

                ' Unlike the USB probe, the hardware text is left as the last candidate set it.
                ' There is no second placeholder pass.
                If String.IsNullOrWhiteSpace(result.StatusText) OrElse result.StatusText = "Nicht geprüft" Then
                    result.StatusText = If(String.IsNullOrWhiteSpace(lastReason), "Kein passender Geräte-Login-Slot gefunden", lastReason)
                End If

                Return result

            Catch ex As FormatException
                result.StatusText = "Geräte-Key-Datei enthält ungültige Base64-Daten"
                Return result

            Catch ex As Exception
                result.StatusText = ex.Message
                Return result

            Finally
                SecureZeroSafe(deviceSecret)
                SecureZeroSafe(deviceIdentityBytes)
                SecureZeroSafe(slotKdfInputBytes)
                SecureZeroSafe(openedSecret)
                SecureZeroSafe(slotKey)
                SecureZeroSafe(slotSalt)
            End Try

        End Function

        ''' <summary>
        ''' Optional path: without one, the most recently written device key file is used, just as
        ''' in ProbeDeviceKey.
        ''' </summary>
        Public Shared Function LoginWithDeviceKey(Optional deviceKeyFilePath As String = Nothing) As Boolean
            Dim ignoredFailureReason As String = Nothing
            Return LoginWithDeviceKey(deviceKeyFilePath, ignoredFailureReason)
        End Function

        ''' <summary>
        ''' Follows the same steps as LoginWithUsbKey, with these differences: it reads the
        ''' computer's identity instead of a drive's, looks in DeviceLoginSlots instead of
        ''' UsbKeySlots, and has no separate hardware-binding check, because the identity is always
        ''' required.
        ''' </summary>
        Public Shared Function LoginWithDeviceKey(deviceKeyFilePath As String,
                                                  ByRef failureReason As String
                                                  ) As Boolean

            failureReason = Nothing

            Dim deviceKey As HeimdallDeviceKeyFile = Nothing
            Dim deviceSecret As Byte() = Nothing
            Dim deviceIdentityBytes As Byte() = Nothing
            Dim slotKdfInputBytes As Byte() = Nothing
            Dim slotKey As Byte() = Nothing
            Dim payloadBytes As Byte() = Nothing
            Dim defaultFilePasswordBytes As Byte() = Nothing
            Dim payloadKey As Byte() = Nothing
            Dim slotSalt As Byte() = Nothing
            ' Holds the real envelope of the current candidate. The slot-opening callback reads
            ' its ProfileId, and it is the object that gets stamped and saved.
            Dim payloadEnvelope As ProfileFileEnvelope = Nothing

            Try
                ' Same default key file choice as ProbeDeviceKey.
                If String.IsNullOrWhiteSpace(deviceKeyFilePath) Then
                    deviceKeyFilePath = FindFirstDeviceKeyFile()
                End If

                If String.IsNullOrWhiteSpace(deviceKeyFilePath) OrElse Not File.Exists(deviceKeyFilePath) Then
                    failureReason = "Kein lokaler Geräte-Login eingerichtet."
                    Return False
                End If

                deviceKey = LoadDeviceKeyFile(deviceKeyFilePath)

                ' Unlike the probe, a null parse result gets its own message before the magic
                ' marker is checked.
                If deviceKey Is Nothing Then
                    failureReason = "Geräte-Key-Datei konnte nicht gelesen werden."
                    Return False
                End If

                If Not String.Equals(deviceKey.Magic, "HEIMDALL_DEVICE_KEY", StringComparison.Ordinal) Then
                    failureReason = "Ungültige Geräte-Key-Datei."
                    Return False
                End If

                If String.IsNullOrWhiteSpace(deviceKey.KeyId) Then
                    failureReason = "Geräte-Key-Datei enthält keine KeyId."
                    Return False
                End If

                If String.IsNullOrWhiteSpace(deviceKey.DeviceSecretBase64) Then
                    failureReason = "Geräte-Key-Datei enthält kein Secret."
                    Return False
                End If

                deviceSecret = Convert.FromBase64String(deviceKey.DeviceSecretBase64)

                ' An empty computer identity makes the next call throw. The outer generic catch
                ' then returns its message as failureReason.
                deviceIdentityBytes = GetLocalDeviceIdentityBytes()
                slotKdfInputBytes = BuildDeviceLoginSlotKdfInput(deviceSecret, deviceIdentityBytes)

                ' Uses the overload that discards searchHadErrors, so an incomplete search gives
                ' the same "no matching profile" message as an empty one.
                Dim candidateProfiles As List(Of String) = FindCandidateProfileFiles(deviceKey)
                If candidateProfiles.Count = 0 Then
                    failureReason = "Kein passendes Profil gefunden."
                    Return False
                End If

                Dim nowUtc As DateTime
                Dim lastFailure As String = Nothing

                For Each profilePath In candidateProfiles
                    SecureZeroSafe(slotKey)
                    SecureZeroSafe(payloadBytes)
                    SecureZeroSafe(defaultFilePasswordBytes)
                    SecureZeroSafe(payloadKey)
                    SecureZeroSafe(slotSalt)
                    slotKey = Nothing
                    payloadBytes = Nothing
                    defaultFilePasswordBytes = Nothing
                    payloadKey = Nothing
                    slotSalt = Nothing

                    Try
                        Dim profileRecoveryInfo As ProfilePasswordChangeRecoveryInfo = Nothing
                        Dim recoveryFailureReason As String = Nothing
                        ' As in the USB login, a recovery problem on any candidate stops the whole
                        ' login, and the remaining candidates are not tried.
                        If Not BeginPasswordChangeRecoveryForLogin(profilePath, profileRecoveryInfo, recoveryFailureReason) Then
                            failureReason = If(String.IsNullOrWhiteSpace(recoveryFailureReason),
                                               "Passwortwechsel-Wiederherstellung fehlgeschlagen.",
                                               recoveryFailureReason)
                            Return False
                        End If

                        ' Read again from the real path after recovery was prepared, so the slot
                        ' and payload come from the restored state.
                        payloadEnvelope = ProfileFileService.LoadEnvelope(profilePath)
                        If payloadEnvelope Is Nothing OrElse payloadEnvelope.DeviceLoginSlots Is Nothing Then
                            Continue For
                        End If

                        ' The id is checked again on the real file, which is the one decrypted and
                        ' saved.
                        If Not String.IsNullOrWhiteSpace(deviceKey.ProfileId) AndAlso
                           Not String.Equals(payloadEnvelope.ProfileId, deviceKey.ProfileId, StringComparison.Ordinal) Then
                            Continue For
                        End If

                        Dim unlockedSlot As MasterKeySlot = payloadEnvelope.DeviceLoginSlots _
                        .FirstOrDefault(Function(s) s IsNot Nothing AndAlso
                                                    String.Equals(s.KeyId, deviceKey.KeyId, StringComparison.OrdinalIgnoreCase))

                        If unlockedSlot Is Nothing Then
                            Continue For
                        End If

                        If Not String.Equals(unlockedSlot.SlotType, AuthenticationService.SlotTypeDeviceLogin, StringComparison.OrdinalIgnoreCase) Then
                            lastFailure = "Der gefundene Slot ist kein Geräte-Login-Slot."
                            Continue For
                        End If

                        If Not TryGetVerifiedNowUtc(unlockedSlot, nowUtc, lastFailure, allowInternetTime:=True) Then
                            Continue For
                        End If

                        ' Unlike the USB login, there is no hardware-binding branch after this
                        ' check, because the computer identity is always mixed into the KDF input.
                        If Not IsDeviceLoginSlotUsable(unlockedSlot, nowUtc, lastFailure) Then
                            Continue For
                        End If

                        slotSalt = Convert.FromBase64String(unlockedSlot.SaltBase64)

                        payloadKey = KeyDerivationService.DeriveKey(
                            slotKdfInputBytes,
                            slotSalt,
                            unlockedSlot.KdfMemoryKiB,
                            unlockedSlot.KdfIterations,
                            unlockedSlot.KdfParallelism
                            )

                        ' Same PIN wrapping as in the USB login. The callback opens whichever slot
                        ' object OpenForLogin hands it, keyed with the device-derived payloadKey.
                        slotKey =
                        SlotPinService.OpenForLogin(
                        profilePath,
                        payloadEnvelope,
                        unlockedSlot,
                        Function(openedSlot) OpenSecretWithDeviceLoginSlot(payloadEnvelope.ProfileId, openedSlot, payloadKey)
                        )

                        payloadBytes = DecryptPayload(payloadEnvelope, slotKey)

                        Dim payload = JsonSerializer.Deserialize(Of ProfilePayload)(
                        Encoding.UTF8.GetString(payloadBytes),
                        CreateJsonOptions()
                        )

                        If payload Is Nothing Then
                            lastFailure = "Profil-Payload konnte nicht gelesen werden."
                            Continue For
                        End If

                        If Not String.Equals(payload.ProfileId, payloadEnvelope.ProfileId, StringComparison.Ordinal) Then
                            lastFailure = "Profil-Payload gehört nicht zu diesem Profil."
                            Continue For
                        End If

                        If payload.DefaultFilePasswordBytes IsNot Nothing AndAlso
                           payload.DefaultFilePasswordBytes.Length > 0 Then
                            defaultFilePasswordBytes = CType(payload.DefaultFilePasswordBytes.Clone(), Byte())
                        End If

                        Dim profile = ConvertPayloadToUserProfile(payload)

                        ' Stamping LastSeenUtc on each successful login is what keeps an
                        ' inactivity-locked device slot usable the next time.
                        unlockedSlot.LastSeenUtc = nowUtc
                        unlockedSlot.UpdatedAtUtc = nowUtc
                        payloadEnvelope.LastLoginUtc = nowUtc
                        payloadEnvelope.UpdatedAtUtc = nowUtc

                        ProfileFileService.SaveEnvelope(profilePath, payloadEnvelope)

                        SessionManager.SetSession(
                            profile,
                            slotKey,
                            profilePath,
                            defaultFilePasswordBytes
                            )

                        If Not FinishPasswordChangeRecoveryAfterLogin(profileRecoveryInfo, recoveryFailureReason) Then
                            SessionManager.Clear(SessionEndReason.Logout)
                            failureReason = If(String.IsNullOrWhiteSpace(recoveryFailureReason),
                                               "Passwortwechsel-Wiederherstellung fehlgeschlagen.",
                                               recoveryFailureReason)
                            Return False
                        End If

                        failureReason = Nothing
                        Return True

                    Catch ex As SlotPinException
                        failureReason = ex.Message
                        Return False

                    Catch ex As CryptographicException
                        ' A wrong device secret, another computer's identity and altered slot or
                        ' payload data all end here with one and the same message.
                        lastFailure = "Geräte-Key passt nicht zu diesem Profil oder Gerät."

                    Catch ex As Exception
                        lastFailure = ex.Message
                    End Try
                Next

                failureReason = If(String.IsNullOrWhiteSpace(lastFailure),
                                   "Kein passender Geräte-Login-Slot gefunden.",
                                   lastFailure
                                   )

                Return False

            Catch ex As FormatException
                failureReason = "Geräte-Key-Datei enthält ungültige Base64-Daten."
                Return False

            Catch ex As Exception
                failureReason = ex.Message
                Return False

            Finally
                SecureZeroSafe(deviceSecret)
                SecureZeroSafe(deviceIdentityBytes)
                SecureZeroSafe(slotKdfInputBytes)
                SecureZeroSafe(slotKey)
                SecureZeroSafe(payloadBytes)
                SecureZeroSafe(defaultFilePasswordBytes)
                SecureZeroSafe(payloadKey)
                SecureZeroSafe(slotSalt)
            End Try

        End Function

        ''' <summary>
        ''' First half of the recovery. It detects an interrupted password change for the profile
        ''' and, if one is found, restores the profile before it is decrypted. On False it has
        ''' already shown an error dialog, and every caller then ends the login without trying
        ''' further candidates.
        ''' </summary>
        Private Shared Function BeginPasswordChangeRecoveryForLogin(profilePath As String,
                                                                    ByRef recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                                    ByRef failureReason As String
                                                                    ) As Boolean

            recoveryInfo = Nothing
            failureReason = Nothing

            ' A failed detection counts as fatal, so the login stops instead of going ahead past
            ' possible leftovers of a password change.
            If Not ProfilePasswordChangeService.TryDetectLoginRecovery(profilePath, recoveryInfo, failureReason) Then
                HeimdallDialogService.ShowError(
                    "Passwortwechsel-Wiederherstellung",
                    "Heimdall konnte den Zustand eines unterbrochenen Passwortwechsels nicht eindeutig bestimmen.",
                    failureReason
                )
                Return False
            End If

            ' No recovery info, or recovery not required, means a normal login with nothing to
            ' prepare.
            If recoveryInfo Is Nothing OrElse Not recoveryInfo.Required Then
                Return True
            End If

            ' The two modes tell the user which password is valid. After cleanup-only it is the
            ' new password. After an interrupted change it is still the old one, because the
            ' previous state is restored.
            If recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.CleanupOnly Then
                HeimdallDialogService.ShowInformation(
                    "Passwortwechsel abschließen",
                    "Der Passwortwechsel wurde bereits erfolgreich abgeschlossen. Heimdall hat noch Transaktionsdateien gefunden und bereinigt diese nach der Anmeldung. Bitte verwenden Sie das neue Profilpasswort.",
                    Nothing,
                    0
                )
            Else
                HeimdallDialogService.ShowInformation(
                    "Unterbrochener Passwortwechsel erkannt",
                    "Heimdall hat einen nicht vollständig abgeschlossenen Passwortwechsel gefunden. Der vorherige sichere Zustand wird automatisch wiederhergestellt. Bitte verwenden Sie für die Anmeldung weiterhin das bisherige Profilpasswort.",
                    Nothing,
                    0
                )
            End If

            ' The restore has to happen before the profile is decrypted. Otherwise the login would
            ' read a half-changed file.
            If Not ProfilePasswordChangeService.PrepareProfileRecoveryBeforeLogin(recoveryInfo, failureReason) Then
                HeimdallDialogService.ShowError(
                    "Wiederherstellung fehlgeschlagen",
                    "Das ursprüngliche Profil konnte nicht für die Anmeldung wiederhergestellt werden.",
                    failureReason
                )
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Second half of the recovery, run once a session exists. If login found nothing to
        ''' recover, it still looks for vault leftovers and uses that info instead. On False it has
        ''' shown an error dialog, and every caller clears the session.
        ''' </summary>
        Private Shared Function FinishPasswordChangeRecoveryAfterLogin(recoveryInfo As ProfilePasswordChangeRecoveryInfo,
                                                                       ByRef failureReason As String
                                                                       ) As Boolean

            failureReason = Nothing

            ' Marks a recovery found here rather than before login. It only decides which success
            ' message is shown.
            Dim autoDetected As Boolean = False

            ' Without a pending profile recovery, leftover vault transaction files are still
            ' looked for. A detection error ends the login, because the vault state cannot be
            ' assigned with certainty.
            If recoveryInfo Is Nothing OrElse Not recoveryInfo.Required Then
                Dim vaultRecoveryInfo As ProfilePasswordChangeRecoveryInfo = Nothing
                If Not ProfilePasswordChangeService.TryDetectVaultRecoveryAfterLogin(vaultRecoveryInfo, failureReason) Then
                    HeimdallDialogService.ShowError(
                        "Passwortwechsel-Wiederherstellung",
                        "Heimdall konnte verbliebene Passwortwechsel-Dateien der Vaults nicht eindeutig zuordnen.",
                        failureReason
                    )
                    Return False
                End If

                If vaultRecoveryInfo Is Nothing OrElse Not vaultRecoveryInfo.Required Then
                    Return True
                End If

                ' recoveryInfo is a ByVal parameter, so this assignment replaces it only inside
                ' this method; the caller's variable keeps its old value.
                recoveryInfo = vaultRecoveryInfo
                autoDetected = True

                HeimdallDialogService.ShowInformation(
                    "Unterbrochener Passwortwechsel erkannt",
                    "Heimdall hat bei den zu diesem Profil gehörenden Vaults Reste eines nicht vollständig abgeschlossenen Passwortwechsels gefunden. Der sichere Zustand wird jetzt automatisch wiederhergestellt bzw. bereinigt.",
                    Nothing,
                    0
                )
            End If

            ' The same completion call serves both recoveries detected at login and vault
            ' recoveries detected here.
            Dim deferredCleanup As Boolean = False
            ' When the state was restored but some files could not be removed yet, deferredCleanup
            ' is set to True, and this still counts as success.
            If Not ProfilePasswordChangeService.CompleteLoginRecovery(recoveryInfo, deferredCleanup, failureReason) Then
                HeimdallDialogService.ShowError(
                    "Wiederherstellung fehlgeschlagen",
                    "Heimdall konnte den Profil- und Vault-Zustand nicht vollständig wiederherstellen. Die Anmeldung wird aus Sicherheitsgründen beendet.",
                    failureReason
                )
                Return False
            End If

            ' The success messages are checked in order: deferred cleanup first, then
            ' cleanup-only, then vault-only, then a full restore.
            If deferredCleanup Then
                ' Shown as a warning, not an error, because the login goes on and the leftover
                ' files are retried on the next login.
                HeimdallDialogService.ShowWarning(
                    "Wiederherstellung abgeschlossen",
                    "Der sichere Zustand wurde wiederhergestellt. Einzelne Transaktionsdateien konnten noch nicht entfernt werden und werden beim nächsten Anmeldeversuch erneut bereinigt.",
                    Nothing
                )
            ElseIf recoveryInfo.Mode = ProfilePasswordChangeRecoveryMode.CleanupOnly Then
                HeimdallDialogService.ShowSuccess(
                    "Passwortwechsel abgeschlossen",
                    "Verbliebene Transaktionsdateien wurden erfolgreich bereinigt.",
                    Nothing,
                    0
                )
            ElseIf autoDetected Then
                HeimdallDialogService.ShowSuccess(
                    "Wiederherstellung abgeschlossen",
                    "Verbliebene Passwortwechsel-Dateien der Vaults wurden erfolgreich bereinigt und der sichere Zustand wurde bestätigt.",
                    Nothing,
                    0
                )
            Else
                HeimdallDialogService.ShowSuccess(
                    "Wiederherstellung abgeschlossen",
                    "Der ursprüngliche Profil- und Vault-Zustand wurde vollständig wiederhergestellt.",
                    Nothing,
                    0
                )
            End If

            Return True
        End Function

        ''' <summary>
        ''' Ends the session with the Logout reason, the same one used when a recovery finish fails.
        ''' </summary>
        Public Shared Sub Logout()
            SessionManager.Clear(SessionEndReason.Logout)
        End Sub


        ''' <summary>
        ''' Reads the whole file as UTF-8 and deserializes it with the shared options. A missing
        ''' file or malformed JSON throws to the caller.
        ''' </summary>
        Friend Shared Function LoadDeviceKeyFile(deviceKeyFilePath As String) _
            As HeimdallDeviceKeyFile
            Return JsonSerializer.Deserialize(
        Of HeimdallDeviceKeyFile)(
        File.ReadAllText(deviceKeyFilePath, Encoding.UTF8),
        CreateJsonOptions()
    )
        End Function

        ''' <summary>
        ''' Returns the full paths of all device key files, newest first. A missing folder gives an
        ''' empty list.
        ''' </summary>
        Public Shared Function FindDeviceKeyFiles() _
            As List(Of String)
            Try
                ' The folder lies under the current Windows user's roaming application data, so
                ' each user has separate device keys.
                Dim deviceKeysFolder =
                    Path.Combine(
                        Environment.GetFolderPath(
                            Environment.SpecialFolder.ApplicationData
                        ),
                "Heimdall",
                "DeviceKeys"
            )

                If Not Directory.Exists(deviceKeysFolder) Then
                    Return New List(Of String)()
                End If

                ' Key files named device.hdk are searched at any depth under the roaming AppData
                ' Heimdall\DeviceKeys folder, newest write first. Any error gives an empty list,
                ' which callers report as "no device login set up".
                Return Directory.GetFiles(
            deviceKeysFolder,
            "device.hdk",
            SearchOption.AllDirectories
        ).OrderByDescending(
            Function(f) File.GetLastWriteTimeUtc(f)
        ).ToList()

            Catch
                Return New List(Of String)()

            End Try
        End Function

        Private Shared Function FindFirstDeviceKeyFile() As String
            ' When no path is given, the most recently written key file is used.
            Return FindDeviceKeyFiles().FirstOrDefault()
        End Function
        ''' <summary>
        ''' Overload for the login, which does not tell search errors apart from "no match".
        ''' </summary>
        Private Shared Function FindCandidateProfileFiles(deviceKeyFile As HeimdallDeviceKeyFile) As List(Of String)
            Dim searchHadErrors As Boolean = False
            Return FindCandidateProfileFiles(deviceKeyFile, searchHadErrors)
        End Function

        ''' <summary>
        ''' Searches the inspection envelopes and returns profile paths, not envelopes, so each
        ''' caller reloads the file it needs.
        ''' </summary>
        Private Shared Function FindCandidateProfileFiles(deviceKeyFile As HeimdallDeviceKeyFile,
                                                          ByRef searchHadErrors As Boolean
                                                          ) As List(Of String)

            Dim result = New List(Of String)

            ' Reset first, because the ByRef flag might arrive set to True.
            searchHadErrors = False

            ' A null key file or a missing profiles folder returns an empty list with the error
            ' flag left False, so the probe reports the key as orphaned.
            If deviceKeyFile Is Nothing OrElse
               Not Directory.Exists(ProfilesFolder) Then
                Return result
            End If

            Dim profilePaths As List(Of String)
            Try
                profilePaths = ProfilePasswordChangeService.GetLoginProfilePaths(ProfilesFolder)
            Catch
                ' Any error while listing profiles is reported through searchHadErrors, so the
                ' probe does not mark the key as orphaned.
                searchHadErrors = True
                Return result
            End Try

            For Each profilePath In profilePaths
                Try
                    Dim inspectionPath = ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath)
                    If String.IsNullOrWhiteSpace(inspectionPath) OrElse Not File.Exists(inspectionPath) Then
                        Continue For
                    End If

                    Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(inspectionPath)

                    If envelope Is Nothing Then
                        Continue For
                    End If

                    ' A key file that names a ProfileId matches that profile only, whatever its
                    ' slots contain. Without a ProfileId, any profile holding a device slot with
                    ' the same KeyId (case ignored) is a candidate.
                    If Not String.IsNullOrWhiteSpace(deviceKeyFile.ProfileId) Then
                        If String.Equals(envelope.ProfileId,
                                     deviceKeyFile.ProfileId,
                                     StringComparison.Ordinal) Then
                            result.Add(profilePath)
                        End If

                        Continue For
                    End If

                    If envelope.DeviceLoginSlots IsNot Nothing AndAlso
                   envelope.DeviceLoginSlots.Any(Function(s) s IsNot Nothing AndAlso
                                                             String.Equals(
                                                                 s.KeyId,
                                                                 deviceKeyFile.KeyId,
                                                                 StringComparison.OrdinalIgnoreCase
                                                             )) Then
                        result.Add(profilePath)
                    End If
                Catch
                    ' A per-profile error sets the flag, and the search continues with the
                    ' remaining profiles.
                    searchHadErrors = True
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' Same read as LoadDeviceKeyFile but for USB key files, and private to this class.
        ''' </summary>
        Private Shared Function LoadUsbKeyFile(usbKeyFilePath As String) _
            As HeimdallUsbKeyFile
            Return JsonSerializer.Deserialize(
        Of HeimdallUsbKeyFile)(
        File.ReadAllText(usbKeyFilePath, Encoding.UTF8),
        CreateJsonOptions()
    )
        End Function

        ''' <summary>
        ''' Candidate search for a USB key. Errors on single profiles are swallowed without a flag,
        ''' so a profile that fails to load looks the same as one that does not match.
        ''' </summary>
        Private Shared Function FindCandidateProfileFiles(usbKeyFile As HeimdallUsbKeyFile) As List(Of String)
            Dim result = New List(Of String)

            If Not Directory.Exists(ProfilesFolder) Then
                Return result
            End If

            ' Unlike the device-key search, an error while listing profiles is not caught here. It
            ' propagates to the caller's outer catch.
            Dim profilePaths = ProfilePasswordChangeService.GetLoginProfilePaths(ProfilesFolder)
            For Each profilePath In profilePaths
                Try
                    Dim inspectionPath = ProfilePasswordChangeService.GetProfileInspectionPathForLogin(profilePath)
                    If String.IsNullOrWhiteSpace(inspectionPath) OrElse Not File.Exists(inspectionPath) Then
                        Continue For
                    End If

                    Dim envelope As ProfileFileEnvelope = ProfileFileService.LoadEnvelope(inspectionPath)
                    ' A null envelope is skipped like an unreadable one.
                    If envelope Is Nothing Then Continue For

                    ' Here ProfileId only narrows the search. The profile must also contain a USB
                    ' slot with the key's KeyId.
                    If Not String.IsNullOrWhiteSpace(usbKeyFile.ProfileId) AndAlso
                   Not String.Equals(envelope.ProfileId, usbKeyFile.ProfileId, StringComparison.Ordinal) Then
                        Continue For
                    End If

                    ' Example: a key file with ProfileId P and KeyId K matches only the profile
                    ' whose id is P if it also holds a USB slot K, with K compared
                    ' case-insensitively. With a blank ProfileId, every profile holding slot K
                    ' matches.
                    If envelope.UsbKeySlots IsNot Nothing AndAlso
                   envelope.UsbKeySlots.Any(
                       Function(s) s IsNot Nothing AndAlso
                                   String.Equals(s.KeyId, usbKeyFile.KeyId,
                                                 StringComparison.OrdinalIgnoreCase)
                   ) Then
                        result.Add(profilePath)
                    End If
                Catch
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' Chooses the clock for a slot's policy checks and timestamps. On failure it sets
        ''' failureReason and leaves nowUtc unchanged, and callers move on to the next candidate.
        ''' </summary>
        Private Shared Function TryGetVerifiedNowUtc(slot As MasterKeySlot,
                                                     ByRef nowUtc As DateTime,
                                                     ByRef failureReason As String,
                                                     Optional allowInternetTime As Boolean = True
                                                     ) As Boolean

            If slot Is Nothing Then
                failureReason = "USB-Slot fehlt."
                Return False
            End If

            ' A missing mode counts as Unlimited, and surrounding spaces are ignored. Unlimited,
            ' SystemClock and any unknown value all use the local clock here. Only
            ' InternetRequired can fail this check.
            Dim timeValidationMode As String = If(slot.TimeValidationMode, AuthenticationService.TimeModeUnlimited).Trim()

            ' Example: " InternetRequired " is trimmed and uses the network. "Offline", or any
            ' other unknown text, falls back to the local clock.
            Select Case timeValidationMode
                Case AuthenticationService.TimeModeInternetRequired
                    ' Every caller shown passes True, so this branch is reached only if a caller
                    ' opts out.
                    If Not allowInternetTime Then
                        failureReason = "Online-Zeitprüfung erst beim Login"
                        Return False
                    End If

                    If TryGetInternetNowUtc(nowUtc, failureReason) Then
                        Return True
                    End If

                    ' Fallback text, for the case that TryGetInternetNowUtc returns False without
                    ' giving a reason.
                    If String.IsNullOrWhiteSpace(failureReason) Then
                        failureReason = "Online-Zeitprüfung fehlgeschlagen."
                    End If
                    Return False

                Case AuthenticationService.TimeModeSystemClock, AuthenticationService.TimeModeUnlimited
                    nowUtc = DateTime.UtcNow
                    Return True

                Case Else
                    nowUtc = DateTime.UtcNow
                    Return True
            End Select

        End Function

        ''' <summary>
        ''' Gets the current UTC time from the Date header of HTTPS responses, trying a fixed list
        ''' of servers in order and caching the first success. It returns False only after every
        ''' server has failed. nowUtc is assigned only on success.
        ''' </summary>
        Private Shared Function TryGetInternetNowUtc(ByRef nowUtc As DateTime,
                                                     ByRef failureReason As String
                                                     ) As Boolean

            SyncLock AuthenticationService.InternetTimeCacheLock
                ' A fetched internet time is reused for up to 30 seconds. It is returned as
                ' stored, not advanced by the time elapsed since the fetch. The lock covers only
                ' the check and the write, so two threads can both go to the network, and the
                ' later write wins.
                If CachedInternetNowUtc <> DateTime.MinValue AndAlso
                   CachedInternetFetchedAtUtc <> DateTime.MinValue AndAlso
                   (DateTime.UtcNow - CachedInternetFetchedAtUtc).TotalSeconds <= AuthenticationService.InternetTimeCacheSeconds Then

                    nowUtc = AuthenticationService.CachedInternetNowUtc
                    failureReason = Nothing
                    Return True
                End If
            End SyncLock

            ' The hosts are tried in this order, and the first usable Date header wins. Each
            ' request waits up to its 3-second timeout, so failing hosts add their waits one after
            ' another.
            Dim timeCheckUrls As String() = {
        "https://www.google.com/generate_204",
        "https://www.cloudflare.com/",
        "https://www.microsoft.com/"
    }

            For Each timeCheckUrl In timeCheckUrls
                Try
                    Dim request = CType(WebRequest.Create(timeCheckUrl), HttpWebRequest)
                    ' HEAD asks only for headers; no response body is needed.
                    request.Method = "HEAD"
                    request.Timeout = 3000
                    request.ReadWriteTimeout = 3000
                    ' Redirects are not followed, so the Date header comes from the first server
                    ' contacted. The next URL is tried after any exception, including the
                    ' WebException raised for an error status, and also when a response has no
                    ' usable Date header.
                    request.AllowAutoRedirect = False
                    ' The no-cache policy keeps a stored response, with its old Date header, from
                    ' being returned in place of a fresh one.
                    request.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                    request.UserAgent = "Heimdall-TimeCheck/1.0"

                    Using response = CType(request.GetResponse(), HttpWebResponse)
                        Dim dateHeader = response.Headers(HttpResponseHeader.Date)
                        Dim parsedDate As DateTimeOffset

                        ' The HTTP Date header has one-second resolution. AssumeUniversal plus
                        ' AdjustToUniversal keep a header without an offset from being read as
                        ' local time.
                        If Not String.IsNullOrWhiteSpace(dateHeader) AndAlso
                           DateTimeOffset.TryParse(
                               dateHeader,
                               Globalization.CultureInfo.InvariantCulture,
                               Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal,
                               parsedDate
                           ) Then

                            ' UtcDateTime gives a DateTime of Kind Utc, matching the UtcNow values
                            ' used by the other time modes.
                            nowUtc = parsedDate.UtcDateTime

                            SyncLock AuthenticationService.InternetTimeCacheLock
                                AuthenticationService.CachedInternetNowUtc = nowUtc
                                ' The fetch instant comes from the local clock, so the age of the
                                ' cache is measured independently of the server time.
                                AuthenticationService.CachedInternetFetchedAtUtc = DateTime.UtcNow
                            End SyncLock

                            failureReason = Nothing
                            Return True
                        End If
                    End Using
                Catch
                End Try
            Next

            failureReason = "Online-Zeitprüfung fehlgeschlagen. Internetverbindung oder Zeitserver nicht erreichbar."
            Return False

        End Function

        ''' <summary>
        ''' Builds the keepalive line shown by the probes. Its checks follow the inactivity part of
        ''' the usability checks, but it only reports and never refuses.
        ''' </summary>
        Private Shared Function BuildKeepAliveStatusText(slot As MasterKeySlot,
                                                         nowUtc As DateTime
                                                         ) As String

            If slot Is Nothing Then
                Return "Keepalive: Slot fehlt"
            End If

            If Not slot.InactivityLockEnabled Then
                Return "Keepalive: deaktiviert"
            End If

            If slot.MaxInactiveDays <= 0 Then
                Return "Keepalive: ungültig konfiguriert"
            End If

            If Not slot.LastSeenUtc.HasValue Then
                Return "Keepalive: noch nie gesehen"
            End If

            ' Whole days left before the inactivity lock, rounded down. Example: MaxInactiveDays
            ' 30, last seen 10.5 days ago: 30 − 10.5 = 19.5, reported as 19. Example: 0.4 days
            ' past the limit: −0.4, floored to −1, reported as expired. Between 0 and 1 day left
            ' it shows "Rest 0 Tag(e)", and the slot is still usable.
            Dim remainingDays As Integer =
        CInt(Math.Floor((slot.LastSeenUtc.Value.AddDays(slot.MaxInactiveDays) - nowUtc).TotalDays))

            If remainingDays < 0 Then
                Return "Keepalive: abgelaufen"
            End If

            ' The last-seen time is the stored UTC value, shown without conversion to local time.
            Return "Keepalive: " & slot.MaxInactiveDays.ToString() & " Tage, zuletzt gesehen " &
               slot.LastSeenUtc.Value.ToString("yyyy-MM-dd HH:mm") & " UTC, Rest " &
               remainingDays.ToString() & " Tag(e)"
        End Function
        ''' <summary>
        ''' Every slot needs a salt, because a key is derived for it either way.
        ''' </summary>
        Private Shared Function HasCompleteLoginMaterial(slot As MasterKeySlot) As Boolean
            ' A blank salt makes any slot incomplete, with or without a PIN.
            If String.IsNullOrWhiteSpace(slot.SaltBase64) Then
                Return False
            End If

            If Not SlotPinService.HasPin(slot) Then
                ' Without a PIN, the encrypted secret, nonce and tag must all be present.
                Return Not String.IsNullOrWhiteSpace(slot.EncryptedSecretBase64) AndAlso
                   Not String.IsNullOrWhiteSpace(slot.NonceBase64) AndAlso
                   Not String.IsNullOrWhiteSpace(slot.TagBase64)
            End If

            Try
                Dim protection As SlotPinProtection = slot.PinProtection
                SlotPinService.BlockingReason(slot)
                ' For PIN-protected slots, completeness is judged by the PIN record instead of
                ' nonce, tag and cipher. The salt must decode to 16 bytes (the TagLength value is
                ' reused here), and both wrapped slots must decode to exactly 88 bytes. The return
                ' value of BlockingReason is ignored; only a SlotPinException from it counts, and
                ' it makes the slot incomplete.
                Return Convert.FromBase64String(protection.Salt).Length = TagLength AndAlso
                   Convert.FromBase64String(protection.WrappedSlot).Length = 88 AndAlso
                   Convert.FromBase64String(protection.RecoverySlot).Length = 88
            Catch ex As Exception When TypeOf ex Is FormatException OrElse
                                         TypeOf ex Is ArgumentNullException OrElse
                                         TypeOf ex Is SlotPinException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Policy check for a USB slot at the given time. It reports the first rule that fails
        ''' through reason, checking in this order: presence, revocation, enabled flag, validity
        ''' window, inactivity, then material.
        ''' </summary>
        Private Shared Function IsUsbSlotUsable(slot As MasterKeySlot,
                                         nowUtc As DateTime,
                                         ByRef reason As String
                                         ) As Boolean

            If slot Is Nothing Then
                reason = "USB-Slot fehlt."
                Return False
            End If

            ' Revocation is checked before the enabled flag, so a slot that is both revoked and
            ' disabled reports revocation.
            If slot.Revoked Then
                reason = "Der USB-Slot wurde widerrufen."
                Return False
            End If

            If Not slot.Enabled Then
                reason = "Der USB-Slot ist deaktiviert."
                Return False
            End If

            ' Both window bounds are inclusive. ValidUntilUtc is ignored when UnlimitedValidity is
            ' set.
            If slot.ValidFromUtc.HasValue AndAlso nowUtc < slot.ValidFromUtc.Value Then
                reason = "Der USB-Slot ist noch nicht gültig."
                Return False
            End If

            If Not slot.UnlimitedValidity AndAlso slot.ValidUntilUtc.HasValue AndAlso nowUtc > slot.ValidUntilUtc.Value Then
                reason = "Der USB-Slot ist abgelaufen."
                Return False
            End If

            If slot.InactivityLockEnabled Then
                ' With the inactivity lock on, a slot that has never been used is refused.
                ' LastSeenUtc therefore has to be set before its first login.
                If Not slot.LastSeenUtc.HasValue Then
                    reason = "Der USB-Slot wurde noch nie erfolgreich verwendet."
                    Return False
                End If

                ' A zero or negative limit would put every login past LastSeenUtc plus the limit,
                ' so it is reported as a configuration error instead.
                If slot.MaxInactiveDays <= 0 Then
                    reason = "Die Inaktivitätssperre ist ungültig konfiguriert."
                    Return False
                End If

                ' The comparison is strict: a login exactly at LastSeenUtc + MaxInactiveDays is
                ' still allowed. Example: last seen 30 days ago with a limit of 30 passes, and one
                ' second later it fails.
                If nowUtc > slot.LastSeenUtc.Value.AddDays(slot.MaxInactiveDays) Then
                    reason = "Der USB-Slot wurde wegen zu langer Inaktivität gesperrt."
                    Return False
                End If
            End If

            ' The material check runs last, so revocation, disabled state and time limits are
            ' reported before an incomplete slot.
            If Not HasCompleteLoginMaterial(slot) Then
                reason = "USB-Slot ist unvollständig."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Applies the same rules in the same order as IsUsbSlotUsable, with device-login wording.
        ''' A change to either method changes only that slot type.
        ''' </summary>
        Private Shared Function IsDeviceLoginSlotUsable(slot As MasterKeySlot,
                                                        nowUtc As DateTime,
                                                        ByRef reason As String
                                                        ) As Boolean

            If slot Is Nothing Then
                reason = "Geräte-Login-Slot fehlt."
                Return False
            End If

            If slot.Revoked Then
                reason = "Der lokale Geräte-Login wurde widerrufen."
                Return False
            End If

            If Not slot.Enabled Then
                reason = "Der lokale Geräte-Login ist deaktiviert."
                Return False
            End If

            If slot.ValidFromUtc.HasValue AndAlso
           nowUtc < slot.ValidFromUtc.Value Then

                reason = "Der lokale Geräte-Login ist noch nicht gültig."
                Return False
            End If

            If Not slot.UnlimitedValidity AndAlso
           slot.ValidUntilUtc.HasValue AndAlso
           nowUtc > slot.ValidUntilUtc.Value Then

                reason = "Der lokale Geräte-Login ist abgelaufen."
                Return False
            End If

            If slot.InactivityLockEnabled Then
                If Not slot.LastSeenUtc.HasValue Then
                    reason = "Der lokale Geräte-Login wurde noch nie erfolgreich verwendet."
                    Return False
                End If

                If slot.MaxInactiveDays <= 0 Then
                    reason = "Die Inaktivitätssperre des lokalen Geräte-Logins ist ungültig konfiguriert."
                    Return False
                End If

                ' Example: MaxInactiveDays 14, last seen 14 days and 1 minute ago: the deadline
                ' already lies in the past, so the slot is locked.
                If nowUtc > slot.LastSeenUtc.Value.AddDays(slot.MaxInactiveDays) Then
                    reason = "Der lokale Geräte-Login wurde wegen zu langer Inaktivität gesperrt."
                    Return False
                End If
            End If

            If Not HasCompleteLoginMaterial(slot) Then
                reason = "Der lokale Geräte-Login-Slot ist unvollständig."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Joins the domain prefix, the device secret and the computer identity into one fresh
        ''' buffer for the KDF. Null or empty inputs throw ArgumentException. The callers wipe the
        ''' returned buffer in their Finally blocks.
        ''' </summary>
        Friend Shared Function BuildDeviceLoginSlotKdfInput(
        deviceSecret As Byte(),
        deviceIdentityBytes As Byte()
    ) As Byte()

            If deviceSecret Is Nothing OrElse deviceSecret.Length = 0 Then
                Throw New ArgumentException(
                "Device-Secret fehlt.",
                NameOf(deviceSecret)
            )
            End If

            If deviceIdentityBytes Is Nothing OrElse
           deviceIdentityBytes.Length = 0 Then

                Throw New ArgumentException(
                "Gerätekennung fehlt.",
                NameOf(deviceIdentityBytes)
            )
            End If

            ' The prefix is plain ASCII text, so its UTF-8 form has one byte per character.
            ' Example: 34 prefix bytes plus a 32-byte secret plus a 16-byte identity give an
            ' 82-byte input.
            Dim domainPrefix As Byte() =
            Encoding.UTF8.GetBytes(
                "HEIMDALL_DEVICE_LOGIN_SLOT_KDF_V1|"
            )

            ' VB array bounds are upper indices, hence the −1. The layout is the 34-byte prefix,
            ' then the device secret, then the device identity. Any change to the prefix or order
            ' changes the derived key for every existing device slot.
            Dim result = New Byte(
            domainPrefix.Length +
            deviceSecret.Length +
            deviceIdentityBytes.Length - 1
        ) {}

            Buffer.BlockCopy(
            domainPrefix,
            0,
            result,
            0,
            domainPrefix.Length
        )

            Buffer.BlockCopy(
            deviceSecret,
            0,
            result,
            domainPrefix.Length,
            deviceSecret.Length
        )

            Buffer.BlockCopy(
            deviceIdentityBytes,
            0,
            result,
            domainPrefix.Length + deviceSecret.Length,
            deviceIdentityBytes.Length
        )

            SecureZeroSafe(domainPrefix)

            ' The returned buffer holds the secret in clear. Every caller shown wipes it in
            ' Finally.
            Return result
        End Function

        ''' <summary>
        ''' The computer identity comes from the same service that reads USB identities. Any change
        ''' in what it returns changes every derived device slot key.
        ''' </summary>
        Private Shared Function GetLocalDeviceIdentityBytes() As Byte()
            Return UsbHardwareIdentityService.GetComputerHardwareIdentityBytes()
        End Function

        ''' <summary>
        ''' Releases the profile secret stored in a device slot, using the key derived from the
        ''' device KDF input. Bad Base64 in the slot throws FormatException; a wrong key or altered
        ''' data throws CryptographicException.
        ''' </summary>
        Private Shared Function OpenSecretWithDeviceLoginSlot(
        profileId As String,
        slot As MasterKeySlot,
        slotKey As Byte()
    ) As Byte()

            Dim encryptedSlot = New AesGcmPayload With {
                .Nonce = Convert.FromBase64String(slot.NonceBase64),
                .Cipher = Convert.FromBase64String(slot.EncryptedSecretBase64),
                .Tag = Convert.FromBase64String(slot.TagBase64)
            }

            Return DecryptWithAesGcm(
        slotKey,
        encryptedSlot,
        BuildSlotAad(profileId, slot.SlotId, slot.SlotType)
    )

        End Function
        ''' <summary>
        ''' Null or empty inputs throw ArgumentException. Both logins and the USB probe let that
        ''' error reach their outer generic catch.
        ''' </summary>
        Friend Shared Function BuildUsbSlotKdfInput(
        usbSecret As Byte(),
        usbHardwareIdentityBytes As Byte()
    ) As Byte()

            If usbSecret Is Nothing OrElse usbSecret.Length = 0 Then
                Throw New ArgumentException("USB-Secret fehlt.", NameOf(usbSecret))
            End If

            If usbHardwareIdentityBytes Is Nothing OrElse
           usbHardwareIdentityBytes.Length = 0 Then

                Throw New ArgumentException(
            "USB-Hardwarekennung fehlt.",
            NameOf(usbHardwareIdentityBytes)
        )
            End If

            Dim domainPrefix As Byte() =
        Encoding.UTF8.GetBytes("HEIMDALL_USB_SLOT_KDF_V1|")

            ' The KDF input is the prefix, then the USB secret, then the hardware identity, with
            ' no separator between them. The prefix is 25 UTF-8 bytes, so a 32-byte secret with a
            ' 16-byte identity gives 73 bytes. Changing the prefix text, the order or either input
            ' changes the derived key, and no existing USB slot would open any more.
            Dim result = New Byte(
        domainPrefix.Length +
        usbSecret.Length +
        usbHardwareIdentityBytes.Length - 1
    ) {}

            Buffer.BlockCopy(
        domainPrefix,
        0,
        result,
        0,
        domainPrefix.Length
    )

            Buffer.BlockCopy(
        usbSecret,
        0,
        result,
        domainPrefix.Length,
        usbSecret.Length
    )

            Buffer.BlockCopy(
        usbHardwareIdentityBytes,
        0,
        result,
        domainPrefix.Length + usbSecret.Length,
        usbHardwareIdentityBytes.Length
    )

            SecureZeroSafe(domainPrefix)

            Return result
        End Function

        ''' <summary>
        ''' Same decryption path as OpenSecretWithDeviceLoginSlot; only the key the callers pass
        ''' differs.
        ''' </summary>
        Private Shared Function OpenSecretWithUsbSlot(
        profileId As String,
        slot As MasterKeySlot,
        slotKey As Byte()
    ) As Byte()

            Dim encryptedSlot = New AesGcmPayload With {
                .Nonce = Convert.FromBase64String(slot.NonceBase64),
                .Cipher = Convert.FromBase64String(slot.EncryptedSecretBase64),
                .Tag = Convert.FromBase64String(slot.TagBase64)
            }

            Return DecryptWithAesGcm(
                slotKey,
                encryptedSlot,
                BuildSlotAad(profileId, slot.SlotId, slot.SlotType)
            )

        End Function

        ''' <summary>
        ''' Decrypts the profile payload with the 32-byte secret released from a slot. The logins
        ''' here pass their slotKey variable as rootSecret, since it holds that released secret.
        ''' </summary>
        Friend Shared Function DecryptPayload(
            envelope As ProfileFileEnvelope,
            rootSecret As Byte()
            ) As Byte()

            ' A missing Base64 field makes Convert throw ArgumentNullException, which the callers
            ' report through their generic catches.
            Dim encryptedPayload = New AesGcmPayload With {
                .Nonce = Convert.FromBase64String(envelope.PayloadNonceBase64),
                .Cipher = Convert.FromBase64String(envelope.PayloadCipherBase64),
                .Tag = Convert.FromBase64String(envelope.PayloadTagBase64)
            }

            Return DecryptWithAesGcm(
                rootSecret,
                encryptedPayload,
                BuildPayloadAad(envelope.ProfileId)
            )
        End Function

        ''' <summary>
        ''' Central AES-GCM decryption. Lengths are checked before AesGcm is called, so malformed
        ''' input fails early with a predictable exception type.
        ''' </summary>
        Private Shared Function DecryptWithAesGcm(
            key As Byte(),
            encrypted As AesGcmPayload,
            aad As Byte()
            ) As Byte()

            ' Only 32-byte keys are accepted, so this is AES-256-GCM. A wrong key length throws
            ' ArgumentException, not CryptographicException. Callers then report it through their
            ' generic catch, not as "key does not match".
            If key Is Nothing OrElse key.Length <> RootSecretLength Then
                Throw New ArgumentException("AES-GCM-Key muss 32 Byte lang sein.", NameOf(key))
            End If

            If encrypted Is Nothing Then
                Throw New ArgumentNullException(NameOf(encrypted))
            End If

            ' Malformed nonce or tag lengths are raised as CryptographicException on purpose.
            ' Callers then treat a damaged slot the same way as a wrong key.
            If encrypted.Nonce Is Nothing OrElse encrypted.Nonce.Length <> NonceLength Then
                Throw New CryptographicException("Nonce ungültig.")
            End If

            If encrypted.Tag Is Nothing OrElse encrypted.Tag.Length <> TagLength Then
                Throw New CryptographicException("Tag ungültig.")
            End If

            If encrypted.Cipher Is Nothing Then
                Throw New CryptographicException("Cipher fehlt.")
            End If

            ' GCM output has the same length as the ciphertext. An empty ciphertext gives an empty
            ' plaintext. A tag mismatch throws an AuthenticationTagMismatchException, which is a
            ' CryptographicException, before any plaintext is returned.
            Dim plaintext(encrypted.Cipher.Length - 1) As Byte

            ' Using disposes the AesGcm instance right after the single Decrypt call.
            Using aes As New AesGcm(key)
                aes.Decrypt(
                    nonce:=encrypted.Nonce,
                    ciphertext:=encrypted.Cipher,
                    tag:=encrypted.Tag,
                    plaintext:=plaintext,
                    associatedData:=aad
                )
            End Using

            ' The caller owns the returned plaintext and is responsible for wiping it.
            Return plaintext

        End Function

        ''' <summary>
        ''' Example: profile id abc gives the AAD text HEIMDALL_PROFILE_PAYLOAD_V2|abc.
        ''' </summary>
        Friend Shared Function BuildPayloadAad(profileId As String) As Byte()
            ' The payload AAD ties the ciphertext to the envelope's profile id. A payload moved
            ' under another profile id fails authentication. This string must match the one used
            ' when the payload was encrypted.
            Return Encoding.UTF8.GetBytes($"HEIMDALL_PROFILE_PAYLOAD_V2|{profileId}")
        End Function

        ''' <summary>
        ''' Example: profile p1, slot s1 and type UsbKey give HEIMDALL_PROFILE_SLOT_V2|p1|s1|UsbKey.
        ''' The type is taken exactly as stored, so relabelling it with different casing also breaks
        ''' the tag check.
        ''' </summary>
        Friend Shared Function BuildSlotAad(profileId As String,
                                     slotId As String,
                                     slotType As String
                                     ) As Byte()
            ' The slot AAD binds the wrapped secret to this profile id, slot id and slot type.
            ' Copying a slot into another profile, or relabelling its type, makes the GCM tag
            ' check fail. The exact text must stay identical to the text used when slots are
            ' written.
            Return Encoding.UTF8.GetBytes(
                "HEIMDALL_PROFILE_SLOT_V2|" & profileId & "|" & slotId & "|" & slotType
            )
        End Function

        ''' <summary>
        ''' Only version, name and creation time go into the UserProfile. The default file password
        ''' reaches the session separately.
        ''' </summary>
        Friend Shared Function ConvertPayloadToUserProfile(
            payload As ProfilePayload
            ) As UserProfile

            If payload Is Nothing Then
                Throw New ArgumentNullException(NameOf(payload))
            End If

            Return New UserProfile With {
                .Version = payload.PayloadVersion,
                .UserName = payload.ProfileName,
                .CreatedAtUtc = payload.CreatedAtUtc
    }
        End Function

        ''' <summary>
        ''' A new options object is created on each call. Property names are matched
        ''' case-insensitively, so key files and payloads may use any casing.
        ''' </summary>
        Friend Shared Function CreateJsonOptions() As JsonSerializerOptions
            ' WriteIndented has no effect on the deserializing calls made in this class; only
            ' serializers that use these options are affected by it.
            Return New JsonSerializerOptions With {
                .WriteIndented = True,
                .PropertyNameCaseInsensitive = True
            }
        End Function

        ''' <summary>
        ''' Null-tolerant, so it can run in Finally blocks for buffers that were never assigned.
        ''' </summary>
        Private Shared Sub SecureZeroSafe(buffer As Byte())
            If buffer IsNot Nothing Then
                HeimdallCrypto.SecureZero(buffer)
            End If
        End Sub

#Region "Unterklasse"

        ''' <summary>
        ''' Holds nonce, ciphertext and tag separately, as they are stored as three Base64 fields.
        ''' </summary>
        Private Class AesGcmPayload

            ''' <summary>
            ''' Must decode to exactly 12 bytes, or DecryptWithAesGcm rejects it.
            ''' </summary>
            Public Property Nonce As Byte()
            ''' <summary>
            ''' May have any length, including zero; the plaintext has the same size.
            ''' </summary>
            Public Property Cipher As Byte()
            ''' <summary>
            ''' Must decode to exactly 16 bytes, or DecryptWithAesGcm rejects it.
            ''' </summary>
            Public Property Tag As Byte()

        End Class

#End Region

    End Class

End Namespace
