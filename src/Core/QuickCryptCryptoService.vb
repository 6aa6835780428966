' Encrypts and decrypts short texts as a prefixed Base64url packet protected with AES-GCM. The key
' is either derived from a password through KeyDerivationService or taken from a stored QuickKey
' in a profile. EncryptAsync writes a binary header, encrypts with that header plus a format label
' as associated data, and appends cipher and tag. Parse undoes the encoding and checks the
' structure. DecryptAsync then chooses between the password, the preferred stored key and the
' other stored keys. A single shared semaphore serializes all password derivations.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports WPFLernenUI.Heimdall.Models

Namespace Core
Public NotInheritable Class QuickCryptCryptoService
    ''' <summary>
    ''' Limit in plaintext bytes for EncryptAsync; Parse applies the same limit to the ciphertext
    ''' length field.
    ''' </summary>
    Public Const MaximumTextBytes As Integer = 1024 * 1024
    ''' <summary>
    ''' No byte order mark, and invalid bytes throw DecoderFallbackException instead of being
    ''' replaced; FriendlyError maps that exception to the damaged-text message.
    ''' </summary>
    Private Shared ReadOnly Utf8 As New Text.UTF8Encoding(False, True)
    ''' <summary>
    ''' Count 1 and maximum 1, so only one key derivation runs at a time across every caller of the
    ''' class.
    ''' </summary>
    Private Shared ReadOnly KdfGate As New SemaphoreSlim(1, 1)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks only the first three characters after leading whitespace, so any "HQC" text counts
    ''' and "HQK1:" text does not; null is treated as empty and gives False.
    ''' </summary>
    Public Shared Function LooksEncrypted(text As String) As Boolean
        Return (If(text, "")).TrimStart().StartsWith("HQC", StringComparison.Ordinal)
    End Function

    Public Shared Function Parse(text As String, Optional prefix As String = "HQC1:") As QuickCryptPacket
        If prefix <> "HQC1:" AndAlso
           prefix <> "HQK1:" Then Throw New ArgumentException("Unbekanntes QuickCrypt-Format.")
        Dim s = If(text, "").Trim()
        If Not s.StartsWith(prefix, StringComparison.Ordinal) Then Throw New FormatException("Kein unterstützter QuickCrypt-Text. Erwartet wird " & prefix)
        Dim body = s.Substring(prefix.Length)
        ' Only the URL-safe alphabet without "=" padding is accepted. The largest packet is at
        ' most 62 header bytes plus 1,048,576 cipher bytes plus the 16-byte tag, which
        ' Base64-encodes to about 1,398,206 characters and so stays under 1,400,000.
        If body.Length = 0 OrElse body.Length > 1400000 OrElse body.Any(Function(c) Not Char.IsAsciiLetterOrDigit(c) AndAlso c <> "-"c AndAlso c <> "_"c) Then
            Throw New FormatException("Der QuickCrypt-Text ist beschädigt oder zu groß.")
        End If
        ' A Base64 text whose length leaves remainder 1 cannot come from any byte count, so it is
        ' rejected before decoding.
        If body.Length Mod 4 = 1 Then Throw New FormatException("Ungültige QuickCrypt-Codierung.")
        ' Maps "-" and "_" back to "+" and "/" and restores padding; for example a 6-character
        ' body gets (4 - 2) Mod 4 = 2 "=" signs, and an 8-character body gets none.
        Dim raw = Convert.FromBase64String(body.Replace("-"c, "+"c).Replace("_"c, "/"c).PadRight(body.Length + ((4 - body.Length Mod 4) Mod 4), "="c))
        Using stream As New MemoryStream(raw, False), reader As New BinaryReader(stream)
            ' The first byte is the format version; EncryptAsync always writes 1.
            If reader.ReadByte() <> 1 Then Throw New FormatException("Diese QuickCrypt-Version wird nicht unterstützt.")
            Dim packet As New QuickCryptPacket With {.Mode = reader.ReadByte()}
            ' Mode 0 carries only a key id, mode 1 carries the derivation parameters alone, and
            ' mode 2 carries both; every other mode byte is rejected.
            If packet.Mode = 0 Then
                packet.KeyId = New Guid(ReadExact(reader, 16)).ToString("N")
            ElseIf packet.Mode = 1 OrElse packet.Mode = 2 Then
                If packet.Mode = 2 Then packet.KeyId = New Guid(ReadExact(reader, 16)).ToString("N")
                packet.Salt = ReadExact(reader, 16)
                packet.MemoryKiB = reader.ReadInt32()
                packet.Iterations = reader.ReadInt32()
                packet.Parallelism = reader.ReadInt32()
                ' AndAlso binds tighter than OrElse, so this throws when none of the three
                ' memory/iteration pairs match or when parallelism is not 2; these are the same
                ' pairs that SupportedParameters accepts.
                If (packet.MemoryKiB <> 256 * 1024 OrElse packet.Iterations <> 4) AndAlso
                   (packet.MemoryKiB <> 384 * 1024 OrElse packet.Iterations <> 4) AndAlso
                   (packet.MemoryKiB <> 512 * 1024 OrElse packet.Iterations <> 6) OrElse packet.Parallelism <> 2 Then Throw New FormatException("Nicht unterstützte Argon2id-Parameter.")
            Else
                Throw New FormatException("Unbekannter QuickCrypt-Schlüsseltyp.")
            End If
            ' "HQK1:" texts may only be password packets, which matches EncryptAsync refusing a
            ' QuickKey for that prefix.
            If prefix = "HQK1:" AndAlso packet.Mode <> 1 Then Throw New FormatException("Ungültiges QuickKey-Paket.")
            packet.Nonce = ReadExact(reader, 12)
            Dim cipherLength = reader.ReadInt32()
            ' The bytes left after the length field must be exactly the ciphertext plus the
            ' 16-byte tag, so truncated data and trailing data both fail here.
            If cipherLength < 1 OrElse cipherLength > MaximumTextBytes OrElse stream.Length - stream.Position <> cipherLength + 16L Then Throw New FormatException("Ungültige QuickCrypt-Länge.")
            ' The header runs up to and including the length field, which is the same byte range
            ' EncryptAsync authenticates.
            packet.Header = raw.Take(CInt(stream.Position)).ToArray()
            packet.Cipher = ReadExact(reader, cipherLength)
            packet.Tag = ReadExact(reader, 16)
            Return packet
        End Using
    End Function

    ''' <summary>
    ''' BinaryReader.ReadBytes returns fewer bytes at the end of the stream instead of throwing, so
    ''' the count is checked explicitly.
    ''' </summary>
    Private Shared Function ReadExact(reader As BinaryReader, count As Integer) As Byte()
        Dim data = reader.ReadBytes(count)
        If data.Length <> count Then Throw New FormatException("Der QuickCrypt-Text ist unvollständig.")
        Return data
    End Function

    ''' <summary>
    ''' Requires a key id in the 32-hex-digit "N" Guid form, because EncryptAsync parses it with
    ''' ParseExact when writing a mode 2 header.
    ''' </summary>
    Public Shared Sub ValidatePasswordKey(key As QuickCryptKeyPayload)
        Dim keyGuid As Guid
        If key Is Nothing OrElse Not Guid.TryParseExact(key.KeyId, "N", keyGuid) OrElse
           key.KeyBytes Is Nothing OrElse key.KeyBytes.Length <> 32 OrElse
           key.PasswordSalt Is Nothing OrElse key.PasswordSalt.Length <> 16 OrElse
           Not SupportedParameters(key.MemoryKiB, key.Iterations, key.Parallelism) Then Throw New ArgumentException("Dieser QuickKey enthält keine gültige Passwortableitung. Bitte einen QuickKey mit eigenem Passwort erstellen.")
    End Sub

    Private Shared Function SupportedParameters(memoryKiB As Integer, iterations As Integer, parallelism As Integer) As Boolean
        If parallelism <> 2 Then Return False
        Return memoryKiB = 256 * 1024 AndAlso iterations = 4 OrElse
            memoryKiB = 384 * 1024 AndAlso iterations = 4 OrElse
            memoryKiB = 512 * 1024 AndAlso iterations = 6
    End Function

    ''' <summary>
    ''' Compares derivation parameters and salt only, not the key id, so any stored key derived with
    ''' the packet's salt and settings counts as a match.
    ''' </summary>
    Private Shared Function MatchesPasswordKey(key As QuickCryptKeyPayload, packet As QuickCryptPacket) As Boolean
        Return key IsNot Nothing AndAlso key.KeyBytes IsNot Nothing AndAlso key.KeyBytes.Length = 32 AndAlso
               key.PasswordSalt IsNot Nothing AndAlso packet.Salt IsNot Nothing AndAlso
               key.MemoryKiB = packet.MemoryKiB AndAlso key.Iterations = packet.Iterations AndAlso
               key.Parallelism = packet.Parallelism AndAlso key.PasswordSalt.SequenceEqual(packet.Salt)
    End Function

    ''' <summary>
    ''' A non-empty last-used key wins when UseLastKey is set; otherwise the default key is used,
    ''' and a missing default gives an empty string.
    ''' </summary>
    Public Shared Function GetPreferredKeyId(data As QuickCryptProfilePayload) As String
        If data Is Nothing OrElse data.Settings Is Nothing Then Return String.Empty
        If data.Settings.UseLastKey AndAlso Not String.IsNullOrEmpty(data.Settings.LastUsedKeyId) Then Return data.Settings.LastUsedKeyId
        Return If(data.Settings.DefaultKeyId, String.Empty)
    End Function

    ''' <summary>
    ''' Mirrors DecryptAsync's choice of key. It returns True when no stored key would be tried for
    ''' a mode 1 or mode 2 packet, and False for mode 0, which never uses a password.
    ''' </summary>
    Public Shared Function RequiresPassword(packet As QuickCryptPacket, data As QuickCryptProfilePayload, Optional selectedKeyId As String = Nothing) As Boolean
        If packet.Mode = 1 Then Return True
        If packet.Mode <> 2 Then Return False
        If data Is Nothing OrElse data.Keys Is Nothing Then Return True
        Dim preferred = If(selectedKeyId, GetPreferredKeyId(data))
        If data.Keys.Any(Function(k) String.Equals(k.KeyId, preferred, StringComparison.OrdinalIgnoreCase) AndAlso MatchesPasswordKey(k, packet)) Then Return False
        If data.Settings IsNot Nothing AndAlso data.Settings.TryOtherKeys Then Return Not data.Keys.Any(Function(k) MatchesPasswordKey(k, packet))
        Return True
    End Function

    ''' <summary>
    ''' Decrypt throws AuthenticationTagMismatchException on a wrong key or altered data. The
    ''' plaintext buffer is zeroed in every case, while the returned string survives.
    ''' </summary>
    Private Shared Function DecryptWithKey(packet As QuickCryptPacket, key As Byte(), prefix As String) As String
        Dim plain(packet.Cipher.Length - 1) As Byte
        Try
            Using aes As New AesGcm(key, 16)
                aes.Decrypt(packet.Nonce, packet.Cipher, packet.Tag, plain, Aad(prefix, packet.Header))
            End Using
            Return Utf8.GetString(plain)
        Finally
            CryptographicOperations.ZeroMemory(plain)
        End Try
    End Function

    Private Shared Function Aad(prefix As String, header As Byte()) As Byte()
        ' The label and prefix go in front of the header, so changing the prefix or any header
        ' byte makes the tag check fail.
        Return Text.Encoding.ASCII.GetBytes("HEIMDALL_QUICKCRYPT|" & prefix).Concat(header).ToArray()
    End Function

    Public Shared Function FriendlyError(ex As Exception) As String
        If TypeOf ex Is CryptographicException Then Return "Entschlüsselung fehlgeschlagen. Passwort oder Schlüssel passt nicht, oder der Text wurde verändert."
        If TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is Text.DecoderFallbackException Then Return "Der QuickCrypt-Text ist beschädigt."
        Return ex.Message
    End Function

    ''' <summary>
    ''' Each new key gets a fresh 16-byte salt and fixed parallelism 2, and the salt is stored with
    ''' the key so a packet can later be matched to it or re-derived from the password.
    ''' </summary>
    Public Shared Async Function CreatePasswordKeyAsync(name As String, password As String, settings As QuickCryptSettingsPayload) As Task(Of QuickCryptKeyPayload)
        Dim cleanName = If(name, "").Trim()
        If cleanName.Length = 0 OrElse cleanName.Length > 80 Then Throw New ArgumentException("Bitte einen Namen mit 1 bis 80 Zeichen eingeben.")
        If String.IsNullOrWhiteSpace(password) Then Throw New ArgumentException("Bitte ein QuickKey-Passwort eingeben.")
        If settings Is Nothing OrElse Not SupportedParameters(settings.ManualMemoryKiB, settings.ManualIterations, 2) Then Throw New ArgumentException("Ungültige QuickCrypt-Sicherheitsstufe.")
        Dim descriptor As New QuickCryptPacket With {
            .Salt = RandomNumberGenerator.GetBytes(16), .MemoryKiB = settings.ManualMemoryKiB,
            .Iterations = settings.ManualIterations, .Parallelism = 2}
        Dim key = Await DeriveAsync(password, descriptor)
        Return New QuickCryptKeyPayload With {
            .DisplayName = cleanName, .KeyBytes = key, .PasswordSalt = descriptor.Salt,
            .MemoryKiB = descriptor.MemoryKiB, .Iterations = descriptor.Iterations,
            .Parallelism = descriptor.Parallelism}
    End Function

    ''' <summary>
    ''' Without a key, a mode 1 packet is built from the password and settings; with a key, a mode 2
    ''' packet reuses the key's stored bytes and parameters, so no derivation runs.
    ''' </summary>
    Public Shared Async Function EncryptAsync(text As String, key As QuickCryptKeyPayload, password As String, settings As QuickCryptSettingsPayload, Optional prefix As String = "HQC1:") As Task(Of String)
        If String.IsNullOrEmpty(text) Then Throw New ArgumentException("Bitte Text eingeben.")
        If prefix <> "HQC1:" AndAlso
           prefix <> "HQK1:" Then Throw New ArgumentException("Unbekanntes QuickCrypt-Format.")
        If Utf8.GetByteCount(text) > MaximumTextBytes Then Throw New ArgumentException("Der Text darf höchstens 1 MiB groß sein.")
        Dim plain = Utf8.GetBytes(text)
        If plain.Length > MaximumTextBytes Then
            CryptographicOperations.ZeroMemory(plain)
            Throw New ArgumentException("Der Text darf höchstens 1 MiB groß sein.")
        End If
        Dim aesKey As Byte() = Nothing
        Try
            ' A fresh random 12-byte nonce is drawn on each call, so the same text and key never
            ' repeat the nonce.
            Dim packet As New QuickCryptPacket With {.Mode = If(key Is Nothing, CByte(1), CByte(2)), .Nonce = RandomNumberGenerator.GetBytes(12)}
            If key IsNot Nothing Then
                ' QuickKey packets are only allowed in "HQC1:" format, since Parse rejects mode 2
                ' under "HQK1:".
                If prefix <> "HQC1:" Then Throw New ArgumentException("Ungültiger QuickKey.")
                ValidatePasswordKey(key)
                packet.KeyId = key.KeyId
                ' Both salt and key bytes are copied, so zeroing aesKey in Finally does not wipe
                ' the caller's stored key.
                packet.Salt = CType(key.PasswordSalt.Clone(), Byte())
                packet.MemoryKiB = key.MemoryKiB
                packet.Iterations = key.Iterations
                packet.Parallelism = key.Parallelism
                aesKey = CType(key.KeyBytes.Clone(), Byte())
            Else
                packet.Salt = RandomNumberGenerator.GetBytes(16)
                packet.MemoryKiB = settings.ManualMemoryKiB
                packet.Iterations = settings.ManualIterations
                packet.Parallelism = 2
                ' The nested checks accept exactly the three supported memory/iteration pairs
                ' before the costly derivation starts.
                If packet.MemoryKiB <> 256 * 1024 OrElse packet.Iterations <> 4 Then
                    If packet.MemoryKiB <> 384 * 1024 OrElse packet.Iterations <> 4 Then
                        If packet.MemoryKiB <> 512 * 1024 OrElse packet.Iterations <> 6 Then Throw New ArgumentException("Ungültige QuickCrypt-Sicherheitsstufe.")
                    End If
                End If
                aesKey = Await DeriveAsync(password, packet)
            End If
            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                ' The write order is version, mode, optional key id, salt and parameters, nonce,
                ' then plaintext length, which is the same order Parse reads.
                writer.Write(CByte(1)) : writer.Write(packet.Mode)
                If packet.Mode = 2 Then writer.Write(Guid.ParseExact(packet.KeyId, "N").ToByteArray())
                If packet.Mode = 1 OrElse packet.Mode = 2 Then
                    writer.Write(packet.Salt) : writer.Write(packet.MemoryKiB) : writer.Write(packet.Iterations) : writer.Write(packet.Parallelism)
                End If
                writer.Write(packet.Nonce) : writer.Write(plain.Length)
                ' The header is captured before cipher and tag are written, so it covers exactly
                ' what Parse later slices off as Header.
                packet.Header = stream.ToArray()
                Dim cipher(plain.Length - 1) As Byte, tag(15) As Byte
                Using aes As New AesGcm(aesKey, 16)
                    aes.Encrypt(packet.Nonce, plain, cipher, tag, Aad(prefix, packet.Header))
                End Using
                writer.Write(cipher) : writer.Write(tag)
                ' The Base64url form drops the padding and replaces "+" and "/" with "-" and "_",
                ' which Parse reverses.
                Return prefix & Convert.ToBase64String(stream.ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Using
        Finally
            CryptographicOperations.ZeroMemory(plain)
            If aesKey IsNot Nothing Then CryptographicOperations.ZeroMemory(aesKey)
        End Try
    End Function

    Public Shared Async Function DecryptAsync(text As String, data As QuickCryptProfilePayload, password As String, Optional prefix As String = "HQC1:", Optional selectedKeyId As String = Nothing) As Task(Of String)
        Dim packet = Parse(text, prefix)
        ' This reads as Mode 1 OrElse (Mode 2 AndAlso password given). Mode 1 always needs the
        ' password; mode 2 without a password falls through to the stored keys.
        If packet.Mode = 1 OrElse packet.Mode = 2 AndAlso Not String.IsNullOrEmpty(password) Then
            Dim derived = Await DeriveAsync(password, packet)
            Try
                Return DecryptWithKey(packet, derived, prefix)
            Finally
                CryptographicOperations.ZeroMemory(derived)
            End Try
        End If
        Dim keys = If(data?.Keys, New List(Of QuickCryptKeyPayload)())
        Dim preferredKeyId = If(selectedKeyId, GetPreferredKeyId(data))
        Dim candidate = keys.FirstOrDefault(Function(k) String.Equals(k.KeyId, preferredKeyId, StringComparison.OrdinalIgnoreCase))
        ' Mode 0 has no derivation parameters to compare, so the preferred key is tried directly.
        If candidate IsNot Nothing AndAlso (packet.Mode = 0 OrElse MatchesPasswordKey(candidate, packet)) Then
            Try
                Return DecryptWithKey(packet, candidate.KeyBytes, prefix)
            Catch ex As AuthenticationTagMismatchException When data.Settings IsNot Nothing AndAlso data.Settings.TryOtherKeys
            End Try
        End If
        If data IsNot Nothing AndAlso data.Settings IsNot Nothing AndAlso data.Settings.TryOtherKeys Then
            For Each key In keys
                ' Skips the key already tried and, for mode 2, any key whose salt and parameters
                ' differ from the packet's.
                If key Is candidate OrElse packet.Mode = 2 AndAlso Not MatchesPasswordKey(key, packet) Then Continue For
                Try
                    Return DecryptWithKey(packet, key.KeyBytes, prefix)
                Catch ex As AuthenticationTagMismatchException
                End Try
            Next
        End If
        ' When a preferred key was found but failed, that failure is reported first; a missing
        ' password for mode 2 comes next, and otherwise the key is absent.
        If candidate IsNot Nothing Then Throw New InvalidOperationException("Entschlüsselung fehlgeschlagen. Der ausgewählte QuickKey passt nicht oder der Text wurde verändert. Wähle den passenden QuickKey oder verwende ausdrücklich den Passwortmodus.")
        If packet.Mode = 2 Then Throw New ArgumentException("Bitte das QuickKey-Passwort für diesen Text eingeben oder den passenden QuickKey importieren.")
        Throw New InvalidOperationException("Der benötigte QuickKey fehlt in diesem Profil. Bitte den passenden QuickKey importieren.")
    End Function

    Private Shared Async Function DeriveAsync(password As String, packet As QuickCryptPacket) As Task(Of Byte())
        ' The password is checked before waiting on the gate, so an empty password never queues
        ' behind a running derivation.
        If String.IsNullOrWhiteSpace(password) Then Throw New ArgumentException("Bitte ein Passwort eingeben.")
        Await KdfGate.WaitAsync()
        Try
            ' Runs the derivation on a pool thread so the awaiting caller is not blocked; the gate
            ' is released in Finally even if the derivation throws.
            Return Await Task.Run(Function() KeyDerivationService.DeriveKey(password, packet.Salt, packet.MemoryKiB, packet.Iterations, packet.Parallelism))
        Finally
            KdfGate.Release()
        End Try
    End Function
End Class
End Namespace
