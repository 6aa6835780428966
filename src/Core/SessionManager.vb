' Holds the logged-in profile's session in shared state: the profile object, its file path, a
' 32-byte root secret and an optional default file password kept only in encrypted form. The
' default password is encrypted with AES-GCM under the root secret. Its associated data includes
' the current profile path, so changing either the path or the secret requires re-encrypting it.
' SetSession starts a session and Clear ends it and wipes its buffers. The rotation and metadata
' methods swap in new state only after all encryption has succeeded. SessionEnding and
' SessionStarted let other code react to these transitions.
Imports System.Security.Cryptography
Imports System.Text
Imports WPFLernenUI.Heimdall.Models

Namespace Core
Public NotInheritable Class SessionManager

    ''' <summary>
    ''' AES-256 key size, which SetSession, the rotation method and IsLoggedIn enforce on the root
    ''' secret.
    ''' </summary>
    Private Const KeyLength As Integer = 32
    ''' <summary>
    ''' GCM nonce and tag sizes. The ciphertext has the same length as the plaintext, so a 20-byte
    ''' password is held as 12 + 20 + 16 bytes.
    ''' </summary>
    Private Const NonceLength As Integer = 12
    Private Const TagLength As Integer = 16

    ''' <summary>
    ''' Raised by Clear before anything is wiped, so handlers can still read the profile and secret.
    ''' SetSession raises it with ProfileChange when it replaces existing data.
    ''' </summary>
    Public Shared Event SessionEnding(reason As SessionEndReason)
    Public Shared Event SessionStarted()

    Private Sub New()
    End Sub

    Public Shared Property CurrentProfile As UserProfile
    ''' <summary>
    ''' Also part of the associated data for the default password. Changing it without re-encrypting
    ''' makes GetDefaultFilePasswordBytes fail authentication.
    ''' </summary>
    Public Shared Property CurrentProfilePath As String

    ''' <summary>
    ''' Owned by this class: callers receive clones, and the stored array is zeroed before it is
    ''' dropped.
    ''' </summary>
    Private Shared _rootSecret As Byte()
    ''' <summary>
    ''' Nonce, ciphertext and tag of the default file password. The methods here set all three
    ''' together or clear all three, and HasDefaultFilePassword checks all three.
    ''' </summary>
    Private Shared _defaultPasswordNonce As Byte()
    Private Shared _defaultPasswordCipher As Byte()
    Private Shared _defaultPasswordTag As Byte()

    ''' <summary>
    ''' Requires both a profile and a root secret of exactly 32 bytes; a path alone does not count.
    ''' </summary>
    Public Shared ReadOnly Property IsLoggedIn As Boolean
        Get
            Return CurrentProfile IsNot Nothing AndAlso
                   _rootSecret IsNot Nothing AndAlso
                   _rootSecret.Length = KeyLength
        End Get
    End Property

    ''' <summary>
    ''' All arguments are validated before any existing session is touched, so a bad argument leaves
    ''' the old session intact. An empty password array is treated as no default password.
    ''' </summary>
    Public Shared Sub SetSession(profile As UserProfile, rootSecret As Byte(), profilePath As String, Optional defaultFilePasswordBytes As Byte() = Nothing)
        If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
        If rootSecret Is Nothing OrElse rootSecret.Length <> KeyLength Then
            Throw New ArgumentException("RootSecret muss 32 Byte lang sein.", NameOf(rootSecret))
        End If
        If String.IsNullOrWhiteSpace(profilePath) Then Throw New ArgumentException("Profilpfad fehlt.", NameOf(profilePath))

        ' Raises SessionEnding only when something is actually held; otherwise it just makes sure
        ' every field is cleared.
        If HasActiveSessionData() Then
            Clear(SessionEndReason.ProfileChange)
        Else
            ClearCore()
        End If

        CurrentProfile = profile
        CurrentProfilePath = profilePath
        ' Cloned so the caller can wipe its own array without affecting the session.
        _rootSecret = CType(rootSecret.Clone(), Byte())

        ' Must come after the root-secret assignment, because ProtectDefaultFilePassword encrypts
        ' under _rootSecret and the current path.
        If defaultFilePasswordBytes IsNot Nothing AndAlso defaultFilePasswordBytes.Length > 0 Then
            ProtectDefaultFilePassword(defaultFilePasswordBytes)
        End If

        RaiseEvent SessionStarted()
    End Sub

    ''' <summary>
    ''' Requires an active session for the same path, compared case-insensitively, and a non-empty
    ''' default password. That password is re-encrypted under the new secret. Unlike SetSession,
    ''' this raises no events.
    ''' </summary>
    Public Shared Sub ReplaceCurrentSessionAfterCredentialRotation(profile As UserProfile, rootSecret As Byte(), profilePath As String, defaultFilePasswordBytes As Byte())
        If Not IsLoggedIn Then Throw New InvalidOperationException("Keine aktive Session vorhanden.")
        If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
        If rootSecret Is Nothing OrElse rootSecret.Length <> KeyLength Then
            Throw New ArgumentException("RootSecret muss 32 Byte lang sein.", NameOf(rootSecret))
        End If
        If String.IsNullOrWhiteSpace(profilePath) Then Throw New ArgumentException("Profilpfad fehlt.", NameOf(profilePath))
        If defaultFilePasswordBytes Is Nothing OrElse defaultFilePasswordBytes.Length = 0 Then
            Throw New ArgumentException("Default-Dateipasswort fehlt.", NameOf(defaultFilePasswordBytes))
        End If
        If Not String.Equals(CurrentProfilePath, profilePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Credential-Rotation darf nur die aktuell aktive Profilsession ersetzen.")
        End If

        Dim newRootSecret As Byte() = CType(rootSecret.Clone(), Byte())
        Dim newNonce(NonceLength - 1) As Byte
        Dim newCipher(defaultFilePasswordBytes.Length - 1) As Byte
        Dim newTag(TagLength - 1) As Byte
        Dim aad As Byte() = Nothing

        Try
            RandomNumberGenerator.Fill(newNonce)

            ' Same bytes that BuildDefaultPasswordAad produces, so GetDefaultFilePasswordBytes can
            ' later decrypt using the stored path.
            aad = Encoding.UTF8.GetBytes("HEIMDALL_SESSION_DEFAULT_FILE_PASSWORD_V1|" & profilePath)
            Using aes As New AesGcm(newRootSecret)
                aes.Encrypt(newNonce, defaultFilePasswordBytes, newCipher, newTag, aad)
            End Using

            ' The old buffers are captured before the swap so they can be zeroed once the new ones
            ' are live.
            Dim oldRootSecret As Byte() = _rootSecret
            Dim oldNonce As Byte() = _defaultPasswordNonce
            Dim oldCipher As Byte() = _defaultPasswordCipher
            Dim oldTag As Byte() = _defaultPasswordTag

            CurrentProfile = profile
            CurrentProfilePath = profilePath
            _rootSecret = newRootSecret
            _defaultPasswordNonce = newNonce
            _defaultPasswordCipher = newCipher
            _defaultPasswordTag = newTag

            ' Clearing the locals keeps the Finally block from zeroing arrays the session now
            ' holds. If an exception occurs before this point, the Finally block wipes the unused
            ' new arrays and the session stays as it was.
            newRootSecret = Nothing
            newNonce = Nothing
            newCipher = Nothing
            newTag = Nothing

            HeimdallCrypto.SecureZero(oldRootSecret)
            HeimdallCrypto.SecureZero(oldNonce)
            HeimdallCrypto.SecureZero(oldCipher)
            HeimdallCrypto.SecureZero(oldTag)
        Finally
            HeimdallCrypto.SecureZero(aad)
            HeimdallCrypto.SecureZero(newRootSecret)
            HeimdallCrypto.SecureZero(newNonce)
            HeimdallCrypto.SecureZero(newCipher)
            HeimdallCrypto.SecureZero(newTag)
        End Try
    End Sub

    ''' <summary>
    ''' Renames the profile object in place and moves the session to a new path. The path is part of
    ''' the associated data, so an existing default password is decrypted under the old path. It is
    ''' then re-encrypted under the new path before CurrentProfilePath changes.
    ''' </summary>
    Public Shared Sub UpdateCurrentProfileMetadata(profileName As String, newProfilePath As String)
        If Not IsLoggedIn Then Throw New InvalidOperationException("Keine aktive Session vorhanden.")

        Dim normalizedName As String = If(profileName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Throw New ArgumentException("Profilname fehlt.", NameOf(profileName))
        If String.IsNullOrWhiteSpace(newProfilePath) Then Throw New ArgumentException("Profilpfad fehlt.", NameOf(newProfilePath))

        Dim defaultPasswordBytes As Byte() = Nothing
        Dim newDefaultPasswordNonce As Byte() = Nothing
        Dim newDefaultPasswordCipher As Byte() = Nothing
        Dim newDefaultPasswordTag As Byte() = Nothing
        Dim aad As Byte() = Nothing
        Dim hasDefaultPassword As Boolean = HasDefaultFilePassword()

        Try
            If hasDefaultPassword Then
                ' Must run while CurrentProfilePath still holds the old path, or the tag check
                ' fails.
                defaultPasswordBytes = GetDefaultFilePasswordBytes()
                If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                    Throw New CryptographicException("Default-Dateipasswort der aktiven Session konnte nicht gelesen werden.")
                End If

                newDefaultPasswordNonce = New Byte(NonceLength - 1) {}
                newDefaultPasswordCipher = New Byte(defaultPasswordBytes.Length - 1) {}
                newDefaultPasswordTag = New Byte(TagLength - 1) {}
                RandomNumberGenerator.Fill(newDefaultPasswordNonce)

                aad = BuildDefaultPasswordAad(newProfilePath)
                Using aes As New AesGcm(_rootSecret)
                    aes.Encrypt(newDefaultPasswordNonce, defaultPasswordBytes, newDefaultPasswordCipher, newDefaultPasswordTag, aad)
                End Using
            End If

            Dim oldDefaultPasswordNonce As Byte() = _defaultPasswordNonce
            Dim oldDefaultPasswordCipher As Byte() = _defaultPasswordCipher
            Dim oldDefaultPasswordTag As Byte() = _defaultPasswordTag

            ' Reached only after encryption has succeeded, so a failure leaves the name, path and
            ' ciphertext unchanged.
            CurrentProfile.UserName = normalizedName
            CurrentProfilePath = newProfilePath

            If hasDefaultPassword Then
                _defaultPasswordNonce = newDefaultPasswordNonce
                _defaultPasswordCipher = newDefaultPasswordCipher
                _defaultPasswordTag = newDefaultPasswordTag

                newDefaultPasswordNonce = Nothing
                newDefaultPasswordCipher = Nothing
                newDefaultPasswordTag = Nothing

                HeimdallCrypto.SecureZero(oldDefaultPasswordNonce)
                HeimdallCrypto.SecureZero(oldDefaultPasswordCipher)
                HeimdallCrypto.SecureZero(oldDefaultPasswordTag)
            End If
        Finally
            HeimdallCrypto.SecureZero(defaultPasswordBytes)
            HeimdallCrypto.SecureZero(newDefaultPasswordNonce)
            HeimdallCrypto.SecureZero(newDefaultPasswordCipher)
            HeimdallCrypto.SecureZero(newDefaultPasswordTag)
            HeimdallCrypto.SecureZero(aad)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a clone, or Nothing when there is no secret. Callers own the copy and may wipe it.
    ''' </summary>
    Public Shared Function GetRootSecretCopy() As Byte()
        If _rootSecret Is Nothing Then Return Nothing
        Return CType(_rootSecret.Clone(), Byte())
    End Function

    ''' <summary>
    ''' Alias of GetRootSecretCopy.
    ''' </summary>
    Public Shared Function GetCurrentKeyCopy() As Byte()
        Return GetRootSecretCopy()
    End Function

    ''' <summary>
    ''' Same key check as IsLoggedIn, but without requiring a profile.
    ''' </summary>
    Public Shared Function HasKey() As Boolean
        Return _rootSecret IsNot Nothing AndAlso _rootSecret.Length = KeyLength
    End Function

    Public Shared Function HasDefaultFilePassword() As Boolean
        Return _defaultPasswordNonce IsNot Nothing AndAlso
               _defaultPasswordCipher IsNot Nothing AndAlso
               _defaultPasswordTag IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns a new plaintext array owned by the caller, or Nothing when logged out or when no
    ''' password is stored. Decrypt throws a CryptographicException if the tag does not match, for
    ''' example after the path changed without re-encryption.
    ''' </summary>
    Public Shared Function GetDefaultFilePasswordBytes() As Byte()
        If Not IsLoggedIn Then Return Nothing
        If Not HasDefaultFilePassword() Then Return Nothing

        Dim plain(_defaultPasswordCipher.Length - 1) As Byte
        Using aes As New AesGcm(_rootSecret)
            aes.Decrypt(_defaultPasswordNonce, _defaultPasswordCipher, _defaultPasswordTag, plain, BuildDefaultPasswordAad())
        End Using
        Return plain
    End Function

    ''' <summary>
    ''' Replaces rather than adds: the old ciphertext is wiped first, then the new bytes are
    ''' encrypted under the current secret and path.
    ''' </summary>
    Public Shared Sub UpdateDefaultFilePassword(defaultFilePasswordBytes As Byte())
        If Not IsLoggedIn Then Throw New InvalidOperationException("Keine aktive Session.")
        If defaultFilePasswordBytes Is Nothing OrElse defaultFilePasswordBytes.Length = 0 Then
            Throw New ArgumentException("Default-Dateipasswort fehlt.", NameOf(defaultFilePasswordBytes))
        End If

        ClearProtectedDefaultPassword()
        ProtectDefaultFilePassword(defaultFilePasswordBytes)
    End Sub

    ''' <summary>
    ''' Handler exceptions are swallowed so the wipe in ClearCore always runs. A throwing handler
    ''' still stops any later handlers for that raise.
    ''' </summary>
    Public Shared Sub Clear(Optional reason As SessionEndReason = SessionEndReason.Logout)
        If HasActiveSessionData() Then
            Try
                RaiseEvent SessionEnding(reason)
            Catch
            End Try
        End If

        ClearCore()
    End Sub

    ''' <summary>
    ''' True when any piece of session state remains, even a partial one, so Clear also notifies for
    ''' half-set sessions.
    ''' </summary>
    Private Shared Function HasActiveSessionData() As Boolean
        Return CurrentProfile IsNot Nothing OrElse
               Not String.IsNullOrWhiteSpace(CurrentProfilePath) OrElse
               _rootSecret IsNot Nothing OrElse
               _defaultPasswordCipher IsNot Nothing
    End Function

    ''' <summary>
    ''' Wipes the password parts and the root secret before dropping their references, then clears
    ''' the profile and path.
    ''' </summary>
    Private Shared Sub ClearCore()
        ClearProtectedDefaultPassword()

        If _rootSecret IsNot Nothing Then
            HeimdallCrypto.SecureZero(_rootSecret)
            _rootSecret = Nothing
        End If

        CurrentProfile = Nothing
        CurrentProfilePath = Nothing
    End Sub

    ''' <summary>
    ''' Allocates fresh arrays rather than reusing old ones, so callers clear the previous ones
    ''' first. A new random nonce on each encryption keeps nonces distinct under one key.
    ''' </summary>
    Private Shared Sub ProtectDefaultFilePassword(defaultFilePasswordBytes As Byte())
        If _rootSecret Is Nothing OrElse _rootSecret.Length <> KeyLength Then
            Throw New InvalidOperationException("RootSecret fehlt.")
        End If

        _defaultPasswordNonce = New Byte(NonceLength - 1) {}
        _defaultPasswordCipher = New Byte(defaultFilePasswordBytes.Length - 1) {}
        _defaultPasswordTag = New Byte(TagLength - 1) {}
        RandomNumberGenerator.Fill(_defaultPasswordNonce)

        Using aes As New AesGcm(_rootSecret)
            aes.Encrypt(_defaultPasswordNonce, defaultFilePasswordBytes, _defaultPasswordCipher, _defaultPasswordTag, BuildDefaultPasswordAad())
        End Using
    End Sub

    Private Shared Sub ClearProtectedDefaultPassword()
        If _defaultPasswordNonce IsNot Nothing Then
            HeimdallCrypto.SecureZero(_defaultPasswordNonce)
            _defaultPasswordNonce = Nothing
        End If

        If _defaultPasswordCipher IsNot Nothing Then
            HeimdallCrypto.SecureZero(_defaultPasswordCipher)
            _defaultPasswordCipher = Nothing
        End If

        If _defaultPasswordTag IsNot Nothing Then
            HeimdallCrypto.SecureZero(_defaultPasswordTag)
            _defaultPasswordTag = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Uses the current path, so it must be called before the path changes.
    ''' </summary>
    Private Shared Function BuildDefaultPasswordAad() As Byte()
        Return BuildDefaultPasswordAad(CurrentProfilePath)
    End Function

    Private Shared Function BuildDefaultPasswordAad(profilePath As String) As Byte()
        ' A null path becomes empty, so the associated data is then just the prefix and separator.
        Dim normalizedPath As String = If(profilePath, String.Empty)
        Return Encoding.UTF8.GetBytes("HEIMDALL_SESSION_DEFAULT_FILE_PASSWORD_V1|" & normalizedPath)
    End Function

End Class
End Namespace
