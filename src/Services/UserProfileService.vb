' Creates user profile objects and stores them as encrypted JSON files through HeimdallCrypto,
' then loads them back the same way. Save and Load both demand a 32-byte key and zero their byte
' buffers in Finally, whether the operation succeeds or throws.
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services
Public Class UserProfileService

    Public Shared Function CreateNewProfile(userName As String) As UserProfile
        If String.IsNullOrWhiteSpace(userName) Then
            Throw New ArgumentException("Benutzername fehlt.", NameOf(userName))
        End If

        ' The name is trimmed and the creation time is recorded in UTC.
        Return New UserProfile() With {
            .UserName = userName.Trim(),
            .CreatedAtUtc = DateTime.UtcNow
        }
    End Function

    Public Shared Sub SaveEncryptedProfile(profile As UserProfile, key As Byte(), outputFilePath As String)
        If profile Is Nothing Then
            Throw New ArgumentNullException(NameOf(profile))
        End If

        If key Is Nothing OrElse key.Length <> 32 Then
            Throw New ArgumentException("Key muss genau 32 Byte lang sein.", NameOf(key))
        End If

        If String.IsNullOrWhiteSpace(outputFilePath) Then
            Throw New ArgumentException("Ausgabepfad fehlt.", NameOf(outputFilePath))
        End If

        ' Indented JSON; Load reads it back with default serializer options.
        Dim profileJson = JsonSerializer.Serialize(profile, New JsonSerializerOptions() With {.WriteIndented = True})

        Dim profileBytes As Byte() = Nothing
        Dim encryptedBytes As Byte() = Nothing

        Try
            profileBytes = Encoding.UTF8.GetBytes(profileJson)
            ' The ProfileJson type flag and the user name plus ".json" go into the encryption
            ' call; Load receives a file-name value back from DecryptBytes but does not use it.
            encryptedBytes = HeimdallCrypto.EncryptBytes(
                profileBytes,
                key,
                HeimdallCrypto.TypeFlags.ProfileJson,
                profile.UserName & ".json"
            )

            Dim outputDirectory = IO.Path.GetDirectoryName(outputFilePath)
            ' A bare file name has no directory part, so it is written relative to the current
            ' directory without creating any folder.
            If Not String.IsNullOrWhiteSpace(outputDirectory) Then
                IO.Directory.CreateDirectory(outputDirectory)
            End If

            ' WriteAllBytes replaces any existing file at this path.
            IO.File.WriteAllBytes(outputFilePath, encryptedBytes)
        Finally
            HeimdallCrypto.SecureZero(profileBytes)
            HeimdallCrypto.SecureZero(encryptedBytes)
        End Try
    End Sub

    Public Shared Function LoadEncryptedProfile(inputFilePath As String, key As Byte()) As UserProfile
        If String.IsNullOrWhiteSpace(inputFilePath) Then
            Throw New ArgumentException("Eingabepfad fehlt.", NameOf(inputFilePath))
        End If

        If key Is Nothing OrElse key.Length <> 32 Then
            Throw New ArgumentException("Key muss genau 32 Byte lang sein.", NameOf(key))
        End If

        ' Checked up front so a missing file gives FileNotFoundException with the path instead of
        ' a later read error.
        If Not IO.File.Exists(inputFilePath) Then
            Throw New IO.FileNotFoundException("Profildatei nicht gefunden.", inputFilePath)
        End If

        Dim encryptedBytes As Byte() = Nothing
        Dim plainBytes As Byte() = Nothing

        Try
            encryptedBytes = IO.File.ReadAllBytes(inputFilePath)
            Dim originalFileName As String = Nothing

            plainBytes = HeimdallCrypto.DecryptBytes(encryptedBytes, key, originalFileName)

            Dim profileJson = Encoding.UTF8.GetString(plainBytes)
            Dim profile = JsonSerializer.Deserialize(Of UserProfile)(profileJson)

            ' A JSON literal null deserializes to Nothing, which is reported as
            ' InvalidDataException instead of being returned.
            If profile Is Nothing Then
                Throw New IO.InvalidDataException("Profil konnte nicht deserialisiert werden.")
            End If

            Return profile
        Finally
            HeimdallCrypto.SecureZero(encryptedBytes)
            HeimdallCrypto.SecureZero(plainBytes)
        End Try
    End Function

End Class
End Namespace
