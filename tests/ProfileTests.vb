Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports Xunit

''' <summary>
''' Profiles, logins and keys through the calls the views make. SessionManager holds one session
''' for the whole process: every test class that logs in joins the collection "Session", so these
''' tests run one after the other.
''' </summary>
<Collection("Session")>
Public Class ProfileTests

    Private Const Password As String = "Korrekt-Pferd-Batterie-7"

    ''' <summary>
    ''' On Linux the user folders count only once they exist, and AuthenticationService captures
    ''' the profiles folder when it is first used.
    ''' </summary>
    Shared Sub New()
        ' With DoNotVerify, GetFolderPath returns the path even when the folder is missing, while
        ' the default option returns an empty string for a missing folder. Creating both folders
        ' first makes every later default lookup, including the one that fixes the profiles
        ' folder, yield a real path.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.DoNotVerify))
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.DoNotVerify))
    End Sub

    ''' <summary>
    ''' As RegisterView.CreateNewProfile: the file name comes from the profile name, the file lives
    ''' in the profiles folder.
    ''' </summary>
    Private Shared Function RegisterProfile(Optional password As String = Password) As String
        ' An eight-hex-digit random suffix keeps names unique across tests and runs, since all
        ' profiles share one profiles folder and a duplicate name is refused (see the rename
        ' test).
        Dim name = "Profil " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Directory.CreateDirectory(HeimdallPaths.ProfilesDirectory)
        Dim path = IO.Path.Combine(HeimdallPaths.ProfilesDirectory, ProfileFileService.BuildProfileFileName(name))
        ProfileFileService.CreateNewProfileFile(name, "Beschreibung", password, path)
        Return path
    End Function

    Private Shared Function NewFolder() As String
        ' Each call gives a fresh uniquely named folder under the system temp folder, used as a
        ' stick or as vault storage; the tests never delete it.
        Return Directory.CreateTempSubdirectory("heimdall-profile-").FullName
    End Function

    ''' <summary>
    ''' Needs a logged-in session, because the root secret comes from SessionManager; every caller
    ''' logs in first and gets the new key and slot ids back through the ByRef arguments.
    ''' </summary>
    Private Shared Function AddUsbKey(profilePath As String, stickFolder As String, ByRef keyId As String, ByRef slotId As String) As Boolean
        Dim errorMessage As String = Nothing
        Dim root = SessionManager.GetRootSecretCopy()
        Return ProfileFileService.AddUsbKeySlot(profilePath, stickFolder, root, New UsbKeySlotCreationOptions With {.Label = "Stick"}, keyId, slotId, errorMessage)
    End Function

    <Fact>
    Public Sub RegisteredProfileLogsInWithItsPasswordOnly()
        Dim path = RegisterProfile()

        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Assert.True(SessionManager.IsLoggedIn)
        Assert.Equal(path, SessionManager.CurrentProfilePath)
        ' After a password login the session's default file password is the UTF-8 encoding of the
        ' profile password itself.
        Assert.Equal(Encoding.UTF8.GetBytes(Password), SessionManager.GetDefaultFilePasswordBytes())

        AuthenticationService.Logout()
        Assert.False(SessionManager.IsLoggedIn)

        ' A wrong password gives False instead of an exception, and no session is left behind.
        Assert.False(AuthenticationService.LoginWithPassword(path, "falsches Passwort"))
        Assert.False(SessionManager.IsLoggedIn)
    End Sub

    <Fact>
    Public Sub RenameWritesNameAndDescriptionAndMovesTheFile()
        Dim path = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        ' Taken while logged in; UpdateProfileMetadata and LoadPayloadWithRootSecret both work
        ' from this copy instead of the password.
        Dim root = SessionManager.GetRootSecretCopy()
        Dim newName = "Umbenannt " & Guid.NewGuid().ToString("N").Substring(0, 8)

        Dim newPath As String = Nothing
        Dim errorMessage As String = Nothing
        ' Passing errorMessage as the assertion's user message makes a failure report the
        ' service's own reason.
        Assert.True(ProfileFileService.UpdateProfileMetadata(path, root, newName, "Neue Beschreibung", newPath, errorMessage), errorMessage)

        Assert.False(File.Exists(path))
        ' The rename moves the file: the old path is gone, and the new one is the new name plus
        ' ".hpf" in the profiles folder.
        Assert.Equal(IO.Path.Combine(HeimdallPaths.ProfilesDirectory, newName & ".hpf"), newPath)
        Dim payload As ProfilePayload = Nothing
        Assert.True(ProfileFileService.LoadPayloadWithRootSecret(newPath, root, payload, errorMessage), errorMessage)
        Assert.Equal(newName, payload.ProfileName)
        Assert.Equal("Neue Beschreibung", payload.ProfileDescription)
        ' Both the encrypted payload and the readable envelope carry the new name, so the profile
        ' list and the loaded profile agree.
        Assert.Equal(newName, ProfileFileService.LoadEnvelope(newPath).DisplayName)
        AuthenticationService.Logout()
        ' The moved file still opens with the unchanged password, so a rename touches only the
        ' name and description.
        Assert.True(AuthenticationService.LoginWithPassword(newPath, Password))
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub RenameRefusesAnExistingProfileAndKeepsTheFile()
        Dim path = RegisterProfile()
        Dim other = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        ' Reading the other profile's display name from its envelope makes the requested name
        ' collide exactly.
        Dim otherName = ProfileFileService.LoadEnvelope(other).DisplayName
        Dim before = File.ReadAllText(path)

        Dim newPath As String = Nothing
        Dim errorMessage As String = Nothing
        Assert.False(ProfileFileService.UpdateProfileMetadata(path, SessionManager.GetRootSecretCopy(), otherName, "", newPath, errorMessage))

        Assert.Equal("Ein Profil mit diesem Namen existiert bereits.", errorMessage)
        ' Comparing the whole file text shows the refused rename wrote nothing to the profile.
        Assert.Equal(before, File.ReadAllText(path))
        ' Creating a profile over an existing file is refused too, with an IOException instead of
        ' a False result.
        Assert.Throws(Of IOException)(Sub() ProfileFileService.CreateNewProfileFile(otherName, "", Password, other))
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub UsbKeyOnAStickLogsIn()
        Dim path = RegisterProfile()
        Dim stick = NewFolder()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim keyId As String = Nothing
        Dim slotId As String = Nothing
        Assert.True(AddUsbKey(path, stick, keyId, slotId))
        AuthenticationService.Logout()

        ' The key file always lands at this fixed relative place on the stick: a "Heimdall"
        ' subfolder with a fixed file name.
        Dim keyFile = IO.Path.Combine(stick, "Heimdall", "heimdall_usbkey.huk")
        ' ProbeUsbKey inspects the key file without a session; CanLogin says the key can open its
        ' profile.
        Assert.True(AuthenticationService.ProbeUsbKey(keyFile).CanLogin)
        Dim failureReason As String = Nothing
        ' No password is given: the key file alone selects and opens the profile it was created
        ' for.
        Assert.True(AuthenticationService.LoginWithUsbKey(keyFile, failureReason), failureReason)
        Assert.Equal(path, SessionManager.CurrentProfilePath)
        ' Single also checks that exactly one slot exists; a successful USB login stamps that
        ' slot's LastSeenUtc into the envelope.
        Assert.NotNull(ProfileFileService.LoadEnvelope(path).UsbKeySlots.Single().LastSeenUtc)
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub AProfileTakesAtMostThreeUsbKeys()
        Dim path = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        ' Each key goes to its own fresh folder, so the three key files cannot overwrite one
        ' another.
        For i = 1 To 3
            Assert.True(AddUsbKey(path, NewFolder(), Nothing, Nothing))
        Next

        Dim fourthStick = NewFolder()
        Dim errorMessage As String = Nothing
        ' The fourth slot is refused with a False result; default options, without a label, are
        ' enough to reach the limit check.
        Assert.False(ProfileFileService.AddUsbKeySlot(path, fourthStick, SessionManager.GetRootSecretCopy(), New UsbKeySlotCreationOptions(), Nothing, Nothing, errorMessage))

        Assert.Equal("Dieses Profil enthält bereits drei USB-Schlüssel.", errorMessage)
        ' Slot indexes stay 1, 2, 3: the refused add left the envelope's slots unchanged.
        Assert.Equal({1, 2, 3}, ProfileFileService.LoadEnvelope(path).UsbKeySlots.Select(Function(s) s.SlotIndex).ToArray())
        ' No "Heimdall" folder on the fourth stick shows the limit is checked before anything is
        ' written to the stick.
        Assert.False(Directory.Exists(IO.Path.Combine(fourthStick, "Heimdall")))
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub PinProtectsTheUsbSlotUntilItIsRemoved()
        Dim path = RegisterProfile()
        Dim stick = NewFolder()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim slotId As String = Nothing
        Assert.True(AddUsbKey(path, stick, Nothing, slotId))
        Dim keyFile = IO.Path.Combine(stick, "Heimdall", "heimdall_usbkey.huk")

        ' A mode value of 0 is refused with SlotPinException even for a digits-only PIN.
        Assert.Throws(Of SlotPinException)(Sub() SlotPinService.Configure(path, slotId, "UsbKey", "1234", CType(0, SlotPinMode)))
        ' A PIN with a non-digit character is refused even with a valid mode.
        Assert.Throws(Of SlotPinException)(Sub() SlotPinService.Configure(path, slotId, "UsbKey", "12a4", SlotPinMode.Delay))
        ' Accepted: a six-digit PIN in TimedLock mode; later calls refer to the slot by id and the
        ' "UsbKey" kind.
        SlotPinService.Configure(path, slotId, "UsbKey", "482916", SlotPinMode.TimedLock)

        ' Once a PIN is set, the probe reports that the key file alone is no longer enough.
        Assert.True(AuthenticationService.ProbeUsbKey(keyFile).RequiresPin)
        ' The right PIN returns normally; a PIN differing in its last digit throws instead (next
        ' line).
        SlotPinService.VerifyCurrentPin(path, slotId, "UsbKey", "482916")
        Assert.Throws(Of SlotPinException)(Sub() SlotPinService.VerifyCurrentPin(path, slotId, "UsbKey", "482917"))

        ' Removing the PIN restores the slot from its recovery wrap: the key logs in without a PIN.
        SlotPinService.Configure(path, slotId, "UsbKey", Nothing, SlotPinMode.Delay)
        ' The PIN was removed while still logged in; logging out now makes the next line a fresh
        ' login.
        AuthenticationService.Logout()
        Dim failureReason As String = Nothing
        Assert.True(AuthenticationService.LoginWithUsbKey(keyFile, failureReason), failureReason)
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub DeviceLoginLogsInUntilItIsRemoved()
        Dim path = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim slotId As String = Nothing
        Dim keyFile As String = Nothing
        Dim errorMessage As String = Nothing
        ' Besides the slot in the profile, the device login writes a local key file and returns
        ' its path in keyFile.
        Assert.True(ProfileFileService.AddDeviceLoginSlot(path, SessionManager.GetRootSecretCopy(), New DeviceLoginSlotCreationOptions With {.Label = "Laptop"}, slotId, keyFile, errorMessage), errorMessage)
        AuthenticationService.Logout()

        ' FindDeviceKeyFiles, which lists the local device key files, finds the new one.
        Assert.Contains(keyFile, AuthenticationService.FindDeviceKeyFiles())
        Dim failureReason As String = Nothing
        Assert.True(AuthenticationService.LoginWithDeviceKey(keyFile, failureReason), failureReason)
        Assert.Equal(path, SessionManager.CurrentProfilePath)
        AuthenticationService.Logout()

        ' Removal goes by the slot's KeyId, not by the slotId returned when it was added.
        Dim keyId = ProfileFileService.LoadEnvelope(path).DeviceLoginSlots.Single().KeyId
        Assert.True(ProfileFileService.RemoveDeviceLoginSlot(path, keyId, True, errorMessage), errorMessage)
        Assert.Empty(ProfileFileService.LoadEnvelope(path).DeviceLoginSlots)
        Assert.False(File.Exists(keyFile))
        ' With slot and file gone, the device login fails with False.
        Assert.False(AuthenticationService.LoginWithDeviceKey(keyFile, failureReason))
    End Sub

    <Fact>
    Public Sub DeviceAutoLoginOpensTheConfiguredProfileAtStart()
        Dim path = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim errorMessage As String = Nothing
        Assert.True(ProfileFileService.AddDeviceLoginSlot(path, SessionManager.GetRootSecretCopy(), New DeviceLoginSlotCreationOptions(), Nothing, Nothing, errorMessage), errorMessage)
        ' Stores the profile path and device key id as this machine's auto-login choice.
        Assert.True(LocalUiStateService.SetDeviceAutoLogin(path, ProfileFileService.LoadEnvelope(path).DeviceLoginSlots.Single().KeyId))
        AuthenticationService.Logout()

        ' Runs with no session, as at program start.
        Dim result = AutoLoginService.TryAutoLogin()

        ' Cleared before any assert, so a failing assert cannot leave an auto-login configured for
        ' later tests in the process.
        LocalUiStateService.ClearAutoLogin()
        Assert.True(result.Success, result.FailureReason)
        Assert.Equal(path, SessionManager.CurrentProfilePath)
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub DeviceKeyFilesAreDeletedOnlyInTheirOwnFolder()
        ' A device key file placed in an unrelated temp folder, outside the device key folder.
        Dim outside = IO.Path.Combine(NewFolder(), "device.hdk")
        File.WriteAllText(outside, "{}")
        Dim errorMessage As String = Nothing

        ' Deletion outside the device key folder is refused and the file stays.
        Assert.False(ProfileFileService.DeleteLocalDeviceKeyFile(outside, errorMessage))
        Assert.True(File.Exists(outside))

        ' The default path for a fresh GUID key id lies inside the device key folder; its own
        ' folder does not exist yet, hence the next line.
        Dim inside = ProfileFileService.GetDefaultDeviceKeyFilePath(Guid.NewGuid().ToString("D"), Nothing)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(inside))
        File.WriteAllText(inside, "{}")
        Assert.True(ProfileFileService.DeleteLocalDeviceKeyFile(inside, errorMessage), errorMessage)
        ' Deleting a key file inside the device key folder removes its own folder as well.
        Assert.False(Directory.Exists(IO.Path.GetDirectoryName(inside)))
    End Sub

    <Fact>
    Public Sub TamperedPayloadAndForeignRootSecretAreRefused()
        Dim path = RegisterProfile()
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        ' The root secret copy outlives the logout; LoadPayloadWithRootSecret needs no session.
        Dim root = SessionManager.GetRootSecretCopy()
        AuthenticationService.Logout()
        Dim payload As ProfilePayload = Nothing
        Dim failureReason As String = Nothing
        Assert.True(ProfileFileService.LoadPayloadWithRootSecret(path, root, payload, failureReason))

        ' A root secret that does not open the file must not overwrite it.
        Dim before = File.ReadAllText(path)
        ' Thirty-two random bytes stand for a root secret that does not open this file; the save
        ' must check it before writing, as the unchanged text shows.
        Assert.False(ProfileFileService.SavePayloadWithRootSecret(path, Security.Cryptography.RandomNumberGenerator.GetBytes(32), payload, failureReason))
        Assert.Equal(before, File.ReadAllText(path))

        Dim envelope = ProfileFileService.LoadEnvelope(path)
        Dim cipher = Convert.FromBase64String(envelope.PayloadCipherBase64)
        ' Flipping the lowest bit of the first cipher byte is enough for the load to refuse the
        ' payload.
        cipher(0) = cipher(0) Xor CByte(1)
        envelope.PayloadCipherBase64 = Convert.ToBase64String(cipher)
        ' SaveEnvelope writes the edited envelope as it is, so the damaged cipher reaches the
        ' disk.
        ProfileFileService.SaveEnvelope(path, envelope)

        Assert.False(ProfileFileService.LoadPayloadWithRootSecret(path, root, payload, failureReason))
        ' The password login refuses the damaged file as well, not only the root-secret load.
        Assert.False(AuthenticationService.LoginWithPassword(path, Password))
    End Sub

    <Fact>
    Public Sub FirstRunSetupCreatesAProfileWithItsThreeVaults()
        Dim storage = NewFolder()
        Dim name = "Erststart " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim failureReason As String = Nothing

        ' One call creates the profile, named from the name argument in the profiles folder, and
        ' its vaults in the storage folder, named from "Tresor".
        Assert.True(FirstRunSetupService.TryCreate(name, Password, storage, "Tresor", failureReason), failureReason)

        Dim path = IO.Path.Combine(HeimdallPaths.ProfilesDirectory, name & ".hpf")
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        ' BuildInventory reads the vaults of the logged-in profile.
        Dim inventory = ProfilePasswordChangeService.BuildInventory(failureReason)
        ' Three vaults, in this order: ".hpv", ".hnv", ".huv", each under the base name given at
        ' setup.
        Assert.Equal({"Tresor.hpv", "Tresor.hnv", "Tresor.huv"}, inventory.Vaults.Select(Function(v) IO.Path.GetFileName(v.LocalFilePath)).ToArray())
        Dim vault As PasswordVaultPayload = Nothing
        ' The new password vault opens with the profile password's UTF-8 bytes, the session's
        ' default file password.
        Assert.True(PasswordVaultFileService.LoadVaultWithPassword(IO.Path.Combine(storage, "Tresor.hpv"), Encoding.UTF8.GetBytes(Password), vault, failureReason), failureReason)
        Assert.Equal(inventory.Vaults(0).VaultId, vault.VaultId)
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub PasswordChangeReencryptsTheVaultsAndRetiresTheOldPassword()
        Dim storage = NewFolder()
        Dim name = "Wechsel " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim failureReason As String = Nothing
        Assert.True(FirstRunSetupService.TryCreate(name, Password, storage, "Tresor", failureReason), failureReason)
        Dim path = IO.Path.Combine(HeimdallPaths.ProfilesDirectory, name & ".hpf")
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim newPassword = Encoding.UTF8.GetBytes("Neues-Profilpasswort-42")

        ' Preflight, prepare and commit run in this order; commit consumes the prepared result and
        ' gets the same new password bytes again.
        Dim preflight = ProfilePasswordChangeService.RunPreflight()
        Assert.True(preflight.Success, preflight.Message)
        Dim prepared = ProfilePasswordChangeService.PreparePasswordChange(newPassword)
        Assert.True(prepared.Success, prepared.Message)
        Dim committed = ProfilePasswordChangeService.CommitPreparedPasswordChange(prepared, newPassword)
        Assert.True(committed.Success, committed.Message)

        Dim vault As PasswordVaultPayload = Nothing
        Dim vaultPath = IO.Path.Combine(storage, "Tresor.hpv")
        ' The vault was re-encrypted: it opens with the new password and refuses the old one.
        Assert.True(PasswordVaultFileService.LoadVaultWithPassword(vaultPath, newPassword, vault, failureReason), failureReason)
        Assert.False(PasswordVaultFileService.LoadVaultWithPassword(vaultPath, Encoding.UTF8.GetBytes(Password), vault, failureReason))
        AuthenticationService.Logout()
        Assert.False(AuthenticationService.LoginWithPassword(path, Password))
        ' This login overload takes the password as bytes.
        Assert.True(AuthenticationService.LoginWithPassword(path, newPassword))
        AuthenticationService.Logout()
    End Sub

    <Fact>
    Public Sub InterruptedPasswordChangeIsRolledBackAtTheNextLogin()
        Dim storage = NewFolder()
        Dim name = "Abbruch " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim failureReason As String = Nothing
        Assert.True(FirstRunSetupService.TryCreate(name, Password, storage, "Tresor", failureReason), failureReason)
        Dim path = IO.Path.Combine(HeimdallPaths.ProfilesDirectory, name & ".hpf")
        Assert.True(AuthenticationService.LoginWithPassword(path, Password))
        Dim newPassword = Encoding.UTF8.GetBytes("Neues-Profilpasswort-43")
        ' Only prepared: the candidate files are written, but nothing is switched yet.
        Dim prepared = ProfilePasswordChangeService.PreparePasswordChange(newPassword)
        Assert.True(prepared.Success, prepared.Message)

        ' The commit's moves, stopped before the cleanup marker: the password vault and the profile
        ' are switched to the new password, their old files wait under the rename names.
        Dim vault = prepared.VaultCandidates(0)
        ' Each move frees a path before the candidate takes it, because File.Move throws when the
        ' target exists; the order is old file to its rename name, then candidate into place.
        File.Move(vault.SourceLocalFilePath, vault.LocalRenameFilePath)
        File.Move(vault.LocalCandidateFilePath, vault.SourceLocalFilePath)
        File.Move(path, prepared.ProfileRenameFilePath)
        File.Move(prepared.ProfileCandidateFilePath, path)
        ' Logging out here stands for the program ending between the moves and the cleanup.
        AuthenticationService.Logout()

        ' The next login, as LoginWithPassword runs it (without its dialogs).
        Dim recovery As ProfilePasswordChangeRecoveryInfo = Nothing
        ' From the leftover files beside the profile path, recovery detection picks Rollback for a
        ' commit stopped before its cleanup marker.
        Assert.True(ProfilePasswordChangeService.TryDetectLoginRecovery(path, recovery, failureReason), failureReason)
        Assert.Equal(ProfilePasswordChangeRecoveryMode.Rollback, recovery.Mode)
        ' Runs before the profile is loaded, so the loads below see the restored file.
        Assert.True(ProfilePasswordChangeService.PrepareProfileRecoveryBeforeLogin(recovery, failureReason), failureReason)
        Dim root As Byte() = Nothing
        Dim filePassword As Byte() = Nothing
        ' The new password no longer opens the file at the profile path: the old profile file is
        ' back.
        Assert.Null(ProfileFileService.LoadProfile(path, newPassword, root, filePassword))
        Dim profile = ProfileFileService.LoadProfile(path, Encoding.UTF8.GetBytes(Password), root, filePassword)
        ' Sets the session by hand, as LoginWithPassword does after loading; CompleteLoginRecovery
        ' runs with this session.
        SessionManager.SetSession(profile, root, path, filePassword)
        Dim cleanupPending As Boolean
        ' With the session set, recovery finishes the rollback; cleanupPending reports whether
        ' cleanup work was left over.
        Assert.True(ProfilePasswordChangeService.CompleteLoginRecovery(recovery, cleanupPending, failureReason), failureReason)
        AuthenticationService.Logout()

        Dim payload As PasswordVaultPayload = Nothing
        ' The password vault is back on the old password too.
        Assert.True(PasswordVaultFileService.LoadVaultWithPassword(vault.SourceLocalFilePath, Encoding.UTF8.GetBytes(Password), payload, failureReason), failureReason)
        Assert.False(cleanupPending)
        ' No file named with the transaction id remains in either folder: all rename and candidate
        ' files are gone.
        Assert.Empty(Directory.GetFiles(HeimdallPaths.ProfilesDirectory, "*" & prepared.TransactionId & "*"))
        Assert.Empty(Directory.GetFiles(storage, "*" & prepared.TransactionId & "*"))
    End Sub

End Class
