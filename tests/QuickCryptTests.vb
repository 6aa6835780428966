Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports Xunit

' SessionManager holds one session for the whole process: tests that log in share one collection.
<Collection("Session")>
Public Class QuickCryptTests

    ' QuickCrypt accepts only its own Argon2id levels; the smallest is 256 MiB with 4 passes,
    ' which is what a new settings object holds.
    Private ReadOnly _settings As New QuickCryptSettingsPayload()

    <Fact>
    Public Async Function TextDecryptsWithItsPasswordOrStoredQuickKeyAndRefusesAWrongPassword() As Task
        ' Password mode: no key, only a password; the text is marked with the "HQC1:" prefix.
        Dim withPassword = Await QuickCryptCryptoService.EncryptAsync("Treffen um acht", Nothing, "richtig", _settings)
        Assert.StartsWith("HQC1:", withPassword)
        Assert.Equal("Treffen um acht", Await QuickCryptCryptoService.DecryptAsync(withPassword, Nothing, "richtig"))
        ' ThrowsAnyAsync also accepts exceptions derived from CryptographicException for the wrong
        ' password.
        Await Assert.ThrowsAnyAsync(Of CryptographicException)(Function() QuickCryptCryptoService.DecryptAsync(withPassword, Nothing, "falsch"))

        Dim key = Await QuickCryptCryptoService.CreatePasswordKeyAsync(" Team ", "quickkey-passwort", _settings)
        Dim data As New QuickCryptProfilePayload()
        data.Keys.Add(key)
        ' Key mode: the key and no password, with the default settings of a new profile payload.
        Dim withKey = Await QuickCryptCryptoService.EncryptAsync("Geheimer Plan", key, Nothing, data.Settings)
        ' As the view does in QuickKey mode: no password, the selected stored key.
        Assert.False(QuickCryptCryptoService.RequiresPassword(QuickCryptCryptoService.Parse(withKey), data, key.KeyId))
        ' Decrypts from the profile's stored key, selected by id, with no password and the
        ' expected prefix.
        Assert.Equal("Geheimer Plan", Await QuickCryptCryptoService.DecryptAsync(withKey, data, Nothing, "HQC1:", key.KeyId))
        ' With another QuickKey selected, the text needs its password.
        Dim otherKey As New QuickCryptKeyPayload With {.KeyBytes = New Byte(31) {}, .PasswordSalt = New Byte(15) {}, .MemoryKiB = key.MemoryKiB, .Iterations = key.Iterations, .Parallelism = key.Parallelism}
        Dim otherData As New QuickCryptProfilePayload()
        otherData.Keys.Add(otherKey)
        Assert.True(QuickCryptCryptoService.RequiresPassword(QuickCryptCryptoService.Parse(withKey), otherData, otherKey.KeyId))
        ' The QuickKey's own password opens its texts without the profile.
        Assert.Equal("Geheimer Plan", Await QuickCryptCryptoService.DecryptAsync(withKey, Nothing, "quickkey-passwort"))
        ' A wrong password is refused for texts made with a key as well.
        Await Assert.ThrowsAnyAsync(Of CryptographicException)(Function() QuickCryptCryptoService.DecryptAsync(withKey, Nothing, "falsch"))
    End Function

    <Fact>
    Public Async Function QuickKeysAddedRenamedAndDeletedAreKeptInTheProfileAcrossLogins() As Task
        ' A fresh temp folder per run keeps the profile path from colliding with earlier runs.
        Dim profilePath = Path.Combine(Directory.CreateTempSubdirectory("heimdall-quickcrypt-").FullName, "QuickCrypt.hpf")
        ProfileFileService.CreateNewProfileFile("QuickCrypt", "", "profil-passwort", profilePath)
        Dim first = Await QuickCryptCryptoService.CreatePasswordKeyAsync("Erster", "eins", _settings)
        Dim second = Await QuickCryptCryptoService.CreatePasswordKeyAsync("Zweiter", "zwei", _settings)
        ' Cloned before the zeroing below, so the stored bytes can be compared with the original.
        Dim firstBytes = CType(first.KeyBytes.Clone(), Byte())
        Try
            Assert.True(AuthenticationService.LoginWithPassword(profilePath, "profil-passwort"))
            QuickCryptProfileService.AddKey(first.DisplayName, first)
            QuickCryptProfileService.AddKey(second.DisplayName, second)
            ' The views zero their key bytes after AddKey; the profile keeps its own copy.
            CryptographicOperations.ZeroMemory(first.KeyBytes)
            ' Adding an already stored key again is refused, even under another name.
            Assert.Throws(Of InvalidOperationException)(Sub() QuickCryptProfileService.AddKey("Doppelt", second))
            ' Mutate changes the session's QuickCrypt data; here it makes the second key the
            ' default.
            QuickCryptProfileService.Mutate(Sub(d) d.Settings.DefaultKeyId = second.KeyId)
            QuickCryptProfileService.RenameKey(first.KeyId, "  Umbenannt  ")
            QuickCryptProfileService.DeleteKey(second.KeyId)
            ' Without a session, reading the QuickCrypt data throws instead of returning empty
            ' data.
            SessionManager.Clear()
            Assert.Throws(Of InvalidOperationException)(Function() QuickCryptProfileService.ReadSnapshot())

            Assert.True(AuthenticationService.LoginWithPassword(profilePath, "profil-passwort"))
            ' The snapshot is disposable; Using releases it at the end of the block.
            Using snapshot = QuickCryptProfileService.ReadSnapshot()
                Dim key = Assert.Single(snapshot.Data.Keys)
                Assert.Equal(first.KeyId, key.KeyId)
                Assert.Equal("Umbenannt", key.DisplayName)
                ' The stored bytes equal the clone: zeroing the caller's array did not reach the
                ' profile's copy.
                Assert.Equal(firstBytes, key.KeyBytes)
                ' The default pointed at the deleted key.
                Assert.Equal("", snapshot.Data.Settings.DefaultKeyId)
            End Using
        Finally
            ' Clears the session even after a failed assert, so later tests in the collection
            ' start logged out.
            SessionManager.Clear()
        End Try
    End Function

    <Fact>
    Public Async Function ExportedQuickKeyImportsWithItsTransportPasswordOnly() As Task
        Dim key = Await QuickCryptCryptoService.CreatePasswordKeyAsync("Austausch", "quickkey-passwort", _settings)
        Dim file = Path.Combine(Directory.CreateTempSubdirectory("heimdall-quickcrypt-").FullName, "QuickKey.hqk")
        ' Export and import as QuickKeyManagementView does them.
        IO.File.WriteAllText(file, Await QuickCryptCryptoService.EncryptAsync(JsonSerializer.Serialize(key), Nothing, "transport", _settings, "HQK1:"), New UTF8Encoding(False))
        ' An exported key stays within 16384 bytes.
        Assert.True(New FileInfo(file).Length <= 16384)

        Dim exchangeText = IO.File.ReadAllText(file)
        ' Decrypted with an empty profile payload and the transport password; no stored key is
        ' selected.
        Dim imported = JsonSerializer.Deserialize(Of QuickCryptKeyPayload)(
            Await QuickCryptCryptoService.DecryptAsync(exchangeText, New QuickCryptProfilePayload(), "transport", "HQK1:", Nothing))
        ' Returns normally for the imported key, so the import checks pass.
        QuickCryptCryptoService.ValidatePasswordKey(imported)
        Assert.Equal(key.KeyId, imported.KeyId)
        Assert.Equal(key.KeyBytes, imported.KeyBytes)
        ' The imported copy opens what the original key encrypted.
        Dim data As New QuickCryptProfilePayload()
        data.Keys.Add(imported)
        ' Encrypted with the original key object; decrypted through the imported copy.
        Dim text = Await QuickCryptCryptoService.EncryptAsync("Hallo", key, Nothing, _settings)
        Assert.Equal("Hallo", Await QuickCryptCryptoService.DecryptAsync(text, data, Nothing, "HQC1:", imported.KeyId))

        Await Assert.ThrowsAnyAsync(Of CryptographicException)(
            Function() QuickCryptCryptoService.DecryptAsync(exchangeText, New QuickCryptProfilePayload(), "anderes", "HQK1:", Nothing))
    End Function

    <Fact>
    Public Sub SessionStampStopsBeingCurrentAfterLogout()
        ' The path is only recorded by SetSession; no file is created there.
        Dim profilePath = Path.Combine(Path.GetTempPath(), "heimdall-stamp.hpf")
        SessionManager.SetSession(New UserProfile With {.UserName = "Stempel"}, RandomNumberGenerator.GetBytes(32), profilePath)
        Try
            ' Bound to the session that is current when the stamp is made.
            Dim stamp As New QuickCryptSessionStamp()
            Assert.True(stamp.IsCurrent())
            SessionManager.Clear()
            Assert.False(stamp.IsCurrent())
            ' A new login is another session.
            SessionManager.SetSession(New UserProfile With {.UserName = "Stempel"}, RandomNumberGenerator.GetBytes(32), profilePath)
            ' A new login with the same user and path is still another session, so the old stamp
            ' stays stale.
            Assert.False(stamp.IsCurrent())
        Finally
            SessionManager.Clear()
        End Try
    End Sub

End Class
