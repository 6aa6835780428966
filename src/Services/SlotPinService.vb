' Manages optional PIN protection for the USB-key and device-login master key slots in a profile
' file. Configure and ChangeMode take the slot's 60-byte secret (its nonce, tag and encrypted
' secret) and seal it twice with AES-GCM: once under a key derived from the PIN, and once under
' the session's root secret as a recovery copy. Both seals are bound to profile, slot and mode
' through associated data. OpenForLoginCore unwraps the PIN copy at login, builds a temporary
' unlocked slot and hands it to the caller's opener, while recording failed attempts and locks in
' the profile. Every write goes through SaveChecked, so each method reads the file text first and
' passes the returned text on to its next save.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services
''' <summary>
''' Has only shared members and a private constructor, so it is never instantiated. The login flag
''' below is its only shared state.
''' </summary>
Public NotInheritable Class SlotPinService
    ''' <summary>
    ''' Is 0 when idle and 1 while OpenForLoginCore runs. It is set with CompareExchange and cleared
    ''' in that method's Finally, so a second PIN login started in the same process is rejected
    ''' rather than racing on the same counter and file.
    ''' </summary>
    Private Shared _loginAttempt As Integer
    ''' <summary>
    ''' These cost parameters are passed to KeyDerivationService.DeriveKey for every PIN key. The
    ''' stored data keeps only the salt, so changing any of them makes every existing WrappedSlot
    ''' undecryptable.
    ''' </summary>
    Private Const MemoryKiB As Integer = 65536
    Private Const Iterations As Integer = 3
    Private Const Parallelism As Integer = 2

    Private Sub New()
    End Sub

    Public Shared Function HasPin(slot As MasterKeySlot) As Boolean
        Return slot IsNot Nothing AndAlso slot.PinProtection IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns a German message when PIN login must be refused now, or Nothing when it may go ahead
    ''' (also when the slot has no PIN). The profile-password requirement wins over any timed lock.
    ''' Remaining time is rounded up to whole seconds, with a floor of 1: 74.2 s left gives 75,
    ''' shown as "1 Min. 15 Sek.", and 30.2 s gives "31 Sekunden".
    ''' </summary>
    Public Shared Function BlockingReason(slot As MasterKeySlot) As String
        If Not HasPin(slot) Then Return Nothing
        Dim protection = slot.PinProtection
        ' A malformed protection record throws here instead of being reported as unlocked.
        ValidateProtection(protection)
        If protection.RequiresProfilePassword Then Return "3 von 3 PIN-Versuchen verbraucht. Die PIN-Anmeldung für diesen Schlüssel ist gesperrt. Mit dem Profilpasswort anmelden und den PIN-Schutz beim betreffenden Anmeldeschlüssel ändern oder deaktivieren."
        If protection.LockedUntilUtc.HasValue AndAlso protection.LockedUntilUtc.Value > DateTime.UtcNow Then
            Dim remaining = Math.Max(1, CInt(Math.Ceiling((protection.LockedUntilUtc.Value - DateTime.UtcNow).TotalSeconds)))
            Dim remainingText = If(remaining < 60, remaining.ToString() & " Sekunden", (remaining \ 60).ToString() & " Min. " & (remaining Mod 60).ToString() & " Sek.")
            Dim usedText As String
            If protection.Mode = SlotPinMode.Delay Then
                usedText = "Fehlversuche: " & protection.FailedAttempts.ToString() & ". "
            ElseIf protection.Mode = SlotPinMode.TimedLock AndAlso protection.FailedAttempts = 0 Then
                usedText = "3 von 3 PIN-Versuchen verbraucht. Nach der Sperre stehen wieder 3 Versuche zur Verfügung. "
            Else
                ' Clamped so a counter above 3 (possible in other modes) never shows a negative
                ' number.
                Dim remainingAttempts = Math.Max(0, 3 - protection.FailedAttempts)
                usedText = protection.FailedAttempts.ToString() & " von 3 PIN-Versuchen verbraucht. Verbleibende Versuche nach der Wartezeit: " & remainingAttempts.ToString() & ". "
            End If
            Return usedText &
                   "PIN-Anmeldung für diesen Schlüssel gesperrt. Verbleibende Wartezeit beim Anzeigen: " & remainingText & ". Erneut möglich ab " & protection.LockedUntilUtc.Value.ToLocalTime().ToString("dd.MM.yyyy HH:mm:ss") & "."
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts only version-1 records with a defined mode and a counter from 0 to 1000. The upper
    ''' bound matches the cap applied when failures are counted.
    ''' </summary>
    Private Shared Sub ValidateProtection(protection As SlotPinProtection)
        If protection Is Nothing OrElse protection.Version <> 1 OrElse Not [Enum].IsDefined(GetType(SlotPinMode), protection.Mode) OrElse
           protection.FailedAttempts < 0 OrElse protection.FailedAttempts > 1000 Then
            Throw New SlotPinException("Ungültige PIN-Konfiguration. Bitte das Profilpasswort verwenden.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the associated data for the GCM seals. Slot id and type tie a blob to one slot of one
    ''' profile. Including the mode means that editing Mode in the file breaks decryption instead of
    ''' quietly changing the protection. The PIN or RECOVERY suffix keeps the two blobs from being
    ''' swapped for each other.
    ''' </summary>
    Private Shared Function Aad(profileId As String, slot As MasterKeySlot, mode As SlotPinMode, recovery As Boolean) As Byte()
        Return Encoding.UTF8.GetBytes("HEIMDALL_PIN_V1|" & profileId & "|" & slot.SlotId & "|" & slot.SlotType &
                                      "|" & CInt(mode).ToString(System.Globalization.CultureInfo.InvariantCulture) &
                                      If(recovery, "|RECOVERY", "|PIN"))
    End Function

    ''' <summary>
    ''' The salt must decode to exactly 16 bytes. The UTF-8 copy of the PIN is wiped whether
    ''' derivation succeeds or throws, and a null PIN is treated as empty.
    ''' </summary>
    Private Shared Function Derive(pin As String, salt As String) As Byte()
        Dim pinBytes = Encoding.UTF8.GetBytes(If(pin, String.Empty))
        Dim saltBytes = Convert.FromBase64String(salt)
        Try
            If saltBytes.Length <> 16 Then Throw New SlotPinException("Ungültige PIN-Konfiguration.")
            Return KeyDerivationService.DeriveKey(pinBytes, saltBytes, MemoryKiB, Iterations, Parallelism)
        Finally
            CryptographicOperations.ZeroMemory(pinBytes)
        End Try
    End Function

    ''' <summary>
    ''' Output is nonce (12) followed by tag (16) and ciphertext, Base64-encoded, with a fresh
    ''' random nonce on each call. For the 60-byte slot secret this makes 88 bytes, the size Open
    ''' insists on.
    ''' </summary>
    Private Shared Function Seal(key As Byte(), plain As Byte(), associated As Byte()) As String
        Dim nonce = RandomNumberGenerator.GetBytes(12)
        Dim cipher(plain.Length - 1) As Byte
        Dim tag(15) As Byte
        Using aes As New AesGcm(key, 16)
            aes.Encrypt(nonce, plain, cipher, tag, associated)
        End Using
        Return Convert.ToBase64String(nonce.Concat(tag).Concat(cipher).ToArray())
    End Function

    ''' <summary>
    ''' Reverses Seal for a 60-byte secret only: 12 + 16 + 60 = 88 bytes. AesGcm checks the tag, and
    ''' a mismatch throws a CryptographicException. The partly written buffer is then wiped and the
    ''' exception rethrown for callers to translate.
    ''' </summary>
    Private Shared Function Open(key As Byte(), value As String, associated As Byte()) As Byte()
        Dim bytes = Convert.FromBase64String(value)
        If bytes.Length <> 88 Then Throw New SlotPinException("Ungültige PIN-Schlüsseldaten.")
        Dim plain(59) As Byte
        Try
            Using aes As New AesGcm(key, 16)
                aes.Decrypt(bytes.AsSpan(0, 12), bytes.AsSpan(28), bytes.AsSpan(12, 16), plain.AsSpan(), associated)
            End Using
            Return plain
        Catch
            CryptographicOperations.ZeroMemory(plain)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Joins the slot's stored nonce, tag and encrypted secret into the 60-byte secret that PIN
    ''' protection wraps. The sizes 12, 16 and 32 are enforced so Unpack can split it back at fixed
    ''' offsets.
    ''' </summary>
    Private Shared Function Pack(slot As MasterKeySlot) As Byte()
        Dim n = Convert.FromBase64String(slot.NonceBase64)
        Dim t = Convert.FromBase64String(slot.TagBase64)
        Dim s = Convert.FromBase64String(slot.EncryptedSecretBase64)
        If n.Length <> 12 OrElse t.Length <> 16 OrElse s.Length <> 32 Then Throw New SlotPinException("Der Login-Slot besitzt ein nicht unterstütztes Format.")
        Return n.Concat(t).Concat(s).ToArray()
    End Function

    ''' <summary>
    ''' Writes a 60-byte secret back into the slot's three fields at offsets 0, 12 and 28, reversing
    ''' Pack.
    ''' </summary>
    Private Shared Sub Unpack(slot As MasterKeySlot, bytes As Byte())
        If bytes.Length <> 60 Then Throw New SlotPinException("Ungültige Slot-Daten.")
        slot.NonceBase64 = Convert.ToBase64String(bytes, 0, 12)
        slot.TagBase64 = Convert.ToBase64String(bytes, 12, 16)
        slot.EncryptedSecretBase64 = Convert.ToBase64String(bytes, 28, 32)
    End Sub

    ''' <summary>
    ''' Returns the envelope's own list rather than a copy, so Remove and Add in the login path
    ''' change what gets saved.
    ''' </summary>
    Private Shared Function Slots(envelope As ProfileFileEnvelope, kind As String) As List(Of MasterKeySlot)
        If kind = "UsbKey" Then Return envelope.UsbKeySlots
        If kind = "DeviceLogin" Then Return envelope.DeviceLoginSlots
        Throw New SlotPinException("Nur USB- und Geräte-Login unterstützen PIN-Schutz.")
    End Function

    ''' <summary>
    ''' Uses optimistic concurrency: under the write guard, the file must still match the text read
    ''' earlier, otherwise nothing is written. The text after saving is returned, so a caller can
    ''' chain several saves within one operation.
    ''' </summary>
    Private Shared Function SaveChecked(path As String, envelope As ProfileFileEnvelope, expected As String) As String
        Using ProfileWriteGuard.Acquire(path)
            If File.ReadAllText(path) <> expected Then Throw New SlotPinException("Das Profil wurde während des Vorgangs geändert. Bitte erneut anmelden.")
            ProfileFileService.SaveEnvelope(path, envelope)
            Return File.ReadAllText(path)
        End Using
    End Function

    ''' <summary>
    ''' Production entry point. The PIN comes from the entry dialog, which is told whether the slot
    ''' is in Paranoia mode.
    ''' </summary>
    Public Shared Function OpenForLogin(path As String, envelope As ProfileFileEnvelope, slot As MasterKeySlot,
                                        openSlot As Func(Of MasterKeySlot, Byte())) As Byte()
        Return OpenForLoginCore(path, envelope, slot, openSlot, Function() Dialogs.PinEntryWindow.RequestLogin(slot.PinProtection.Mode = SlotPinMode.Paranoia))
    End Function

    ''' <summary>
    ''' Unlocks a PIN-protected slot and returns the secret produced by openSlot; slots without a
    ''' PIN go straight to openSlot. Failures surface as SlotPinException, and the caller owns the
    ''' returned array.
    ''' </summary>
    Friend Shared Function OpenForLoginCore(path As String, envelope As ProfileFileEnvelope, slot As MasterKeySlot,
                                            openSlot As Func(Of MasterKeySlot, Byte()), requestPin As Func(Of String)) As Byte()
        If Not HasPin(slot) Then Return openSlot(slot)
        If Threading.Interlocked.CompareExchange(_loginAttempt, 1, 0) <> 0 Then Throw New SlotPinException("Eine PIN-Anmeldung läuft bereits.")
        Dim key As Byte() = Nothing, recoveryBytes As Byte() = Nothing, secret As Byte() = Nothing
        Try
            Dim blocked = BlockingReason(slot)
            If blocked IsNot Nothing Then Throw New SlotPinException(blocked)
            ' The caller's envelope and slot must match the file exactly, compared as JSON. Later
            ' saves write the caller's envelope object back, so a stale in-memory copy would
            ' otherwise overwrite newer changes.
            Dim expected = File.ReadAllText(path)
            Dim loaded = ProfileFileService.LoadEnvelope(path)
            Dim current = Slots(loaded, slot.SlotType).FirstOrDefault(Function(item) item.SlotId = slot.SlotId)
            If current Is Nothing OrElse JsonSerializer.Serialize(current) <> JsonSerializer.Serialize(slot) OrElse
               JsonSerializer.Serialize(loaded) <> JsonSerializer.Serialize(envelope) Then
                Throw New SlotPinException("Der Login-Slot wurde geändert. Bitte erneut versuchen.")
            End If

            Dim protection = slot.PinProtection
            Dim paranoia = protection.Mode = SlotPinMode.Paranoia
            ' Paranoia mode removes the slot from disk before the PIN is even requested. It is
            ' added back only after a successful unlock, so a cancel, a wrong PIN or an
            ' interrupted run leaves the slot deleted, and only the profile password works.
            If paranoia Then
                Slots(envelope, slot.SlotType).Remove(slot)
                expected = SaveChecked(path, envelope, expected)
            End If

            Dim pin = requestPin.Invoke()
            If pin Is Nothing Then Throw New SlotPinException(If(paranoia, "PIN-Anmeldung abgebrochen. Der Login-Slot wurde entfernt. Bitte das Profilpasswort verwenden.", "PIN-Anmeldung abgebrochen."))
            ' Other modes count the attempt and save a lock before the PIN is checked; success
            ' later clears both. Delays are 5 s for attempt 1, 15 s for attempt 2, 30 s for
            ' attempt 3, and 60 s from attempt 4 on (Delay mode keeps counting). At three
            ' failures, TimedLock switches to 15 minutes and resets the counter. ProfileLock
            ' instead sets the flag that makes BlockingReason refuse every later PIN login.
            If Not paranoia Then
                protection.FailedAttempts = Math.Min(1000, protection.FailedAttempts + 1)
                Dim delay = If(protection.FailedAttempts = 1, 5, If(protection.FailedAttempts = 2, 15, If(protection.FailedAttempts = 3, 30, 60)))
                protection.LockedUntilUtc = DateTime.UtcNow.AddSeconds(delay)
                If protection.Mode = SlotPinMode.TimedLock AndAlso protection.FailedAttempts >= 3 Then
                    protection.LockedUntilUtc = DateTime.UtcNow.AddMinutes(15)
                    protection.FailedAttempts = 0
                ElseIf protection.Mode = SlotPinMode.ProfileLock AndAlso protection.FailedAttempts >= 3 Then
                    protection.RequiresProfilePassword = True
                End If
                expected = SaveChecked(path, envelope, expected)
            End If

            ' A wrong PIN shows up as a tag mismatch. The message then adds the lock just recorded
            ' when BlockingReason reports one, otherwise a retry hint.
            Try
                key = Derive(pin, protection.Salt)
                recoveryBytes = Open(key, protection.WrappedSlot, Aad(envelope.ProfileId, slot, protection.Mode, False))
            Catch ex As CryptographicException
                Throw New SlotPinException(If(paranoia, "PIN falsch. Der Login-Slot bleibt entfernt. Bitte das Profilpasswort verwenden.", "PIN falsch. " & If(BlockingReason(slot), "Bitte erneut versuchen.")))
            Finally
                pin = Nothing
            End Try

            ' The JSON round trip gives an independent copy. The unwrapped nonce, tag and secret
            ' go only into this copy, never into the slot that is saved, and the copy's fields are
            ' cleared once openSlot returns or throws.
            Dim unlocked = JsonSerializer.Deserialize(Of MasterKeySlot)(JsonSerializer.Serialize(slot))
            Unpack(unlocked, recoveryBytes)
            Try
                secret = openSlot.Invoke(unlocked)
            Finally
                unlocked.NonceBase64 = Nothing
                unlocked.TagBase64 = Nothing
                unlocked.EncryptedSecretBase64 = Nothing
            End Try

            ' Success resets all lock state and, in Paranoia mode, restores the removed slot
            ' before saving.
            protection.FailedAttempts = 0
            protection.LockedUntilUtc = Nothing
            protection.RequiresProfilePassword = False
            If paranoia Then Slots(envelope, slot.SlotType).Add(slot)
            expected = SaveChecked(path, envelope, expected)
            ' Clearing secret hands the array to the caller, so the Finally does not wipe the
            ' returned value.
            Dim result = secret
            secret = Nothing
            Return result
        Catch ex As IOException
            Throw New SlotPinException("PIN-Anmeldung beendet: Das Profil konnte nicht sicher gespeichert werden. Bitte das Profilpasswort verwenden. " & ex.Message)
        Catch ex As CryptographicException
            Throw New SlotPinException("Der Login-Schlüssel konnte nicht bestätigt werden. Bitte das Profilpasswort verwenden.")
        Finally
            If key IsNot Nothing Then CryptographicOperations.ZeroMemory(key)
            If recoveryBytes IsNot Nothing Then CryptographicOperations.ZeroMemory(recoveryBytes)
            If secret IsNot Nothing Then CryptographicOperations.ZeroMemory(secret)
            Threading.Interlocked.Exchange(_loginAttempt, 0)
        End Try
    End Function

    ''' <summary>
    ''' Checks that currentPin opens the slot's PIN-wrapped secret and throws SlotPinException if it
    ''' does not. It neither counts attempts nor saves. It needs a logged-in session on this same
    ''' profile path, compared case-insensitively, and a PIN of 4 to 12 ASCII digits.
    ''' </summary>
    Public Shared Sub VerifyCurrentPin(path As String, slotId As String, kind As String, currentPin As String)
        If Not SessionManager.IsLoggedIn OrElse Not String.Equals(path, SessionManager.CurrentProfilePath, StringComparison.OrdinalIgnoreCase) Then Throw New SlotPinException("Bitte erneut mit dem Profil anmelden.")
        If currentPin Is Nothing OrElse currentPin.Length < 4 OrElse currentPin.Length > 12 OrElse currentPin.Any(Function(c) c < "0"c OrElse c > "9"c) Then Throw New SlotPinException("Die PIN muss aus 4 bis 12 Ziffern bestehen.")
        Dim key As Byte() = Nothing, current As Byte() = Nothing
        Try
            Dim envelope = ProfileFileService.LoadEnvelope(path)
            Dim slot = Slots(envelope, kind).FirstOrDefault(Function(item) item.SlotId = slotId)
            If slot Is Nothing OrElse slot.Revoked OrElse Not slot.Enabled Then Throw New SlotPinException("Der Schlüssel ist nicht mehr aktiv.")
            If slot.PinProtection Is Nothing Then Throw New SlotPinException("Für diesen Schlüssel ist kein PIN-Schutz eingerichtet.")
            ValidateProtection(slot.PinProtection)
            Try
                key = Derive(currentPin, slot.PinProtection.Salt)
                current = Open(key, slot.PinProtection.WrappedSlot, Aad(envelope.ProfileId, slot, slot.PinProtection.Mode, False))
            Catch ex As CryptographicException
                Throw New SlotPinException("Die bestehende PIN ist nicht korrekt.")
            End Try
        Finally
            If key IsNot Nothing Then CryptographicOperations.ZeroMemory(key)
            If current IsNot Nothing Then CryptographicOperations.ZeroMemory(current)
        End Try
    End Sub

    ''' <summary>
    ''' Re-seals a PIN-protected slot under a new mode with the same PIN. Both copies are opened
    ''' first: the PIN copy proves the PIN, and the recovery copy, under the session root secret,
    ''' proves the file matches this session. A constant-time comparison then requires that both
    ''' hold the same secret.
    ''' </summary>
    Public Shared Sub ChangeMode(path As String, slotId As String, kind As String, currentPin As String, newMode As SlotPinMode)
        If Not SessionManager.IsLoggedIn OrElse Not String.Equals(path, SessionManager.CurrentProfilePath, StringComparison.OrdinalIgnoreCase) Then Throw New SlotPinException("Bitte erneut mit dem Profil anmelden.")
        If currentPin Is Nothing OrElse currentPin.Length < 4 OrElse currentPin.Length > 12 OrElse currentPin.Any(Function(c) c < "0"c OrElse c > "9"c) Then Throw New SlotPinException("Die PIN muss aus 4 bis 12 Ziffern bestehen.")
        If Not [Enum].IsDefined(GetType(SlotPinMode), newMode) Then Throw New SlotPinException("Bitte eine Schutzstufe auswählen.")
        Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            Dim root As Byte() = Nothing, runtimeKey As Byte() = Nothing, currentSecret As Byte() = Nothing, checkSecret As Byte() = Nothing
            Try
                Dim expected = File.ReadAllText(path)
                Dim envelope = ProfileFileService.LoadEnvelope(path)
                Dim slot = Slots(envelope, kind).FirstOrDefault(Function(item) item.SlotId = slotId)
                If slot Is Nothing OrElse slot.Revoked OrElse Not slot.Enabled Then Throw New SlotPinException("Der Schlüssel ist nicht mehr aktiv.")
                If slot.PinProtection Is Nothing Then Throw New SlotPinException("Für diesen Schlüssel ist kein PIN-Schutz eingerichtet.")
                Dim oldProtection = slot.PinProtection
                ValidateProtection(oldProtection)
                Try
                    runtimeKey = Derive(currentPin, oldProtection.Salt)
                    currentSecret = Open(runtimeKey, oldProtection.WrappedSlot, Aad(envelope.ProfileId, slot, oldProtection.Mode, False))
                Catch ex As CryptographicException
                    Throw New SlotPinException("Die bestehende PIN ist nicht korrekt.")
                End Try
                root = SessionManager.GetRootSecretCopy()
                If root Is Nothing OrElse root.Length <> 32 Then Throw New SlotPinException("Bitte erneut mit dem Profil anmelden.")
                Try
                    checkSecret = Open(root, oldProtection.RecoverySlot, Aad(envelope.ProfileId, slot, oldProtection.Mode, True))
                Catch ex As CryptographicException
                    Throw New SlotPinException("Die PIN-Schlüsseldaten passen nicht zur aktiven Sitzung oder wurden verändert.")
                End Try
                If Not CryptographicOperations.FixedTimeEquals(currentSecret, checkSecret) Then Throw New SlotPinException("Die PIN-Schlüsseldaten sind nicht konsistent.")
                ' When the mode is unchanged, returns without writing; the Finally still wipes
                ' every buffer.
                If oldProtection.Mode = newMode Then Return
                CryptographicOperations.ZeroMemory(runtimeKey)
                runtimeKey = Nothing
                ' A fresh salt and a new protection object start the counters and locks from their
                ' defaults, and the new mode goes into both associated-data strings.
                Dim protection As New SlotPinProtection With {.Mode = newMode, .Salt = Convert.ToBase64String(RandomNumberGenerator.GetBytes(16))}
                runtimeKey = Derive(currentPin, protection.Salt)
                protection.WrappedSlot = Seal(runtimeKey, currentSecret, Aad(envelope.ProfileId, slot, newMode, False))
                protection.RecoverySlot = Seal(root, currentSecret, Aad(envelope.ProfileId, slot, newMode, True))
                slot.PinProtection = protection
                ' Version 2 marks the slot as PIN-wrapped, so its plain nonce, tag and secret
                ' fields stay empty.
                slot.SlotVersion = 2
                slot.EncryptedSecretBase64 = Nothing
                slot.NonceBase64 = Nothing
                slot.TagBase64 = Nothing
                slot.UpdatedAtUtc = DateTime.UtcNow
                envelope.UpdatedAtUtc = slot.UpdatedAtUtc
                SaveChecked(path, envelope, expected)
            Finally
                For Each secret In {root, runtimeKey, currentSecret, checkSecret}
                    If secret IsNot Nothing Then CryptographicOperations.ZeroMemory(secret)
                Next
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Sets, replaces or, when newPin is Nothing, removes PIN protection using the session root
    ''' secret, so the old PIN is not needed. The secret comes from the slot's own fields when it is
    ''' unprotected, otherwise from the recovery copy.
    ''' </summary>
    Public Shared Sub Configure(path As String, slotId As String, kind As String, newPin As String, mode As SlotPinMode)
        If Not SessionManager.IsLoggedIn OrElse Not String.Equals(path, SessionManager.CurrentProfilePath, StringComparison.OrdinalIgnoreCase) Then Throw New SlotPinException("Bitte erneut mit dem Profil anmelden.")
        If newPin IsNot Nothing AndAlso (newPin.Length < 4 OrElse newPin.Length > 12 OrElse newPin.Any(Function(c) c < "0"c OrElse c > "9"c)) Then Throw New SlotPinException("Die PIN muss aus 4 bis 12 Ziffern bestehen.")
        If Not [Enum].IsDefined(GetType(SlotPinMode), mode) Then Throw New SlotPinException("Bitte eine Schutzstufe auswählen.")
        Using HeimdallOperationService.BeginCriticalOperation(HeimdallOperationKind.CredentialRotation)
            Dim root = SessionManager.GetRootSecretCopy()
            Dim secret As Byte() = Nothing, key As Byte() = Nothing, plain As Byte() = Nothing
            Try
                Dim expected = File.ReadAllText(path)
                Dim envelope = ProfileFileService.LoadEnvelope(path)
                Dim slot = Slots(envelope, kind).FirstOrDefault(Function(item) item.SlotId = slotId)
                If slot Is Nothing OrElse slot.Revoked OrElse Not slot.Enabled Then Throw New SlotPinException("Der Schlüssel ist nicht mehr aktiv.")
                Dim oldProtection = slot.PinProtection
                If oldProtection IsNot Nothing Then ValidateProtection(oldProtection)
                ' Decrypting the profile payload with the root secret acts as a check. GCM
                ' authentication throws a CryptographicException if the session's root secret does
                ' not belong to this profile, before any slot is changed.
                Dim payloadCipher = Convert.FromBase64String(envelope.PayloadCipherBase64)
                plain = New Byte(payloadCipher.Length - 1) {}
                Using payload As New AesGcm(root, 16)
                    payload.Decrypt(Convert.FromBase64String(envelope.PayloadNonceBase64), payloadCipher, Convert.FromBase64String(envelope.PayloadTagBase64), plain, Encoding.UTF8.GetBytes("HEIMDALL_PROFILE_PAYLOAD_V2|" & envelope.ProfileId))
                End Using
                secret = If(oldProtection Is Nothing, Pack(slot), Open(root, oldProtection.RecoverySlot, Aad(envelope.ProfileId, slot, oldProtection.Mode, True)))
                ' Removing the PIN writes the secret back into the slot's fields and returns the
                ' slot to version 1.
                If newPin Is Nothing Then
                    Unpack(slot, secret)
                    slot.PinProtection = Nothing
                    slot.SlotVersion = 1
                Else
                    If key IsNot Nothing Then CryptographicOperations.ZeroMemory(key)
                    ' The new salt and both seals follow the same layout and associated data as in
                    ' ChangeMode.
                    Dim pin As New SlotPinProtection With {.Mode = mode, .Salt = Convert.ToBase64String(RandomNumberGenerator.GetBytes(16))}
                    key = Derive(newPin, pin.Salt)
                    pin.WrappedSlot = Seal(key, secret, Aad(envelope.ProfileId, slot, mode, False))
                    pin.RecoverySlot = Seal(root, secret, Aad(envelope.ProfileId, slot, mode, True))
                    slot.PinProtection = pin
                    slot.SlotVersion = 2
                    slot.EncryptedSecretBase64 = Nothing
                    slot.NonceBase64 = Nothing
                    slot.TagBase64 = Nothing
                End If
                slot.UpdatedAtUtc = DateTime.UtcNow
                SaveChecked(path, envelope, expected)
            Finally
                For Each item In {root, secret, key, plain}
                    If item IsNot Nothing Then CryptographicOperations.ZeroMemory(item)
                Next
            End Try
        End Using
    End Sub
End Class
End Namespace
