Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports WPFLernenUI.Heimdall
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports Xunit

''' <summary>
''' The password, notes and URL vaults through the file, maintenance and sync services that the
''' vault views call. The sync tests use the servers that tests/servers.sh starts on 127.0.0.1.
''' </summary>
Public Class VaultTests

    ''' <summary>
    ''' One shared file password opens every vault these tests create, load, save, clean up or sync.
    ''' </summary>
    Private Shared ReadOnly FilePassword As Byte() = Encoding.UTF8.GetBytes("Standard-Dateipasswort des Testprofils")
    ''' <summary>
    ''' Filled once, when the class is first used; reading the settings also installs the
    ''' process-wide certificate callback, so every test that touches Servers gets both.
    ''' </summary>
    Private Shared ReadOnly Servers As Dictionary(Of String, String) = ReadServerSettings()

    ''' <summary>
    ''' Parses KEY=VALUE lines, splitting only at the first '=', so "PASSWORD=a=b" gives key
    ''' PASSWORD and value "a=b". Lines with no '=' or a leading '=' are skipped, and a repeated key
    ''' keeps its last value.
    ''' </summary>
    Private Shared Function ReadServerSettings() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)()
        For Each line In File.ReadAllLines("/tmp/heimdall-servers/env")
            Dim split = line.IndexOf("="c)
            If split > 0 Then values(line.Substring(0, split)) = line.Substring(split + 1)
        Next

        ' The app installs no certificate callback: the test trusts its own server's certificate.
        Dim trusted = X509Certificate2.CreateFromPem(File.ReadAllText(values("CERT")))
        ' ServicePointManager applies to the whole test process, not only these tests: a server
        ' certificate passes only when its hash equals the hash of the certificate named by CERT,
        ' whatever the chain errors say.
        ServicePointManager.ServerCertificateValidationCallback =
            Function(sender, certificate, chain, errors) certificate IsNot Nothing AndAlso certificate.GetCertHashString() = trusted.GetCertHashString()
        Return values
    End Function

    ''' <summary>
    ''' Each call yields a fresh, uniquely named temporary directory, so tests never share vault
    ''' files; nothing here deletes it afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateTempSubdirectory("heimdall-vault-").FullName
    End Function

    ''' <summary>
    ''' Maps a test protocol label to settings. "SFTP" and "SFTP-Key" both become protocol SFTP on
    ''' SFTP_PORT. FTP and FTPS keep their label and use FTP_PORT. "SFTP-Key" authenticates with the
    ''' KEY file instead of PASSWORD.
    ''' </summary>
    Private Shared Function Storage(protocol As String) As StorageSettings
        Dim isSftp = protocol.StartsWith("SFTP", StringComparison.Ordinal)
        ' The remote path gets a new 32-hex-digit GUID each call, so each test syncs into its own
        ' server folder and never meets files left by another test or run.
        Return New StorageSettings() With {
            .OnlineProtocol = If(isSftp, "SFTP", protocol),
            .OnlineHost = Servers("HOST"),
            .OnlinePort = Integer.Parse(If(isSftp, Servers("SFTP_PORT"), Servers("FTP_PORT"))),
            .OnlineUserName = Servers("USER"),
            .OnlinePassword = If(protocol = "SFTP-Key", "", Servers("PASSWORD")),
            .SshPrivateKeyPath = If(protocol = "SFTP-Key", Servers("KEY"), ""),
            .OnlineRemotePath = "sync-" & Guid.NewGuid().ToString("N")
        }
    End Function

    ''' <summary>
    ''' Creates the file, adds one entry per title to the first area with the secret "Kennwort
    ''' &lt;title&gt;", then saves again. With no titles the vault stays empty. The returned payload
    ''' is the one just saved, so callers can keep editing and saving it.
    ''' </summary>
    Private Shared Function CreatePasswordVault(path As String, ParamArray titles As String()) As PasswordVaultPayload
        Dim vault As PasswordVaultPayload = Nothing
        Dim reason As String = Nothing
        ' Nothing is passed where a vault id can be given; the profile test passes one explicitly
        ' instead.
        Assert.True(PasswordVaultFileService.CreateNewVaultFile(path, Nothing, FilePassword, vault, reason), reason)
        For Each title In titles
            vault.Entries.Add(New VaultItemPayload() With {
                .AreaId = vault.Areas(0).Id,
                .AreaNameSnapshot = vault.Areas(0).Name,
                .Title = title,
                .UserName = "anna",
                .SecretUtf8 = Encoding.UTF8.GetBytes("Kennwort " & title)
            })
        Next
        ' The second save stores the entries added after creation; the password test then reads
        ' Revision 1 back.
        SavePasswordVault(path, vault)
        Return vault
    End Function

    ''' <summary>
    ''' Fails the test with the service's own reason text when the file cannot be opened with the
    ''' shared password.
    ''' </summary>
    Private Shared Function LoadPasswordVault(path As String) As PasswordVaultPayload
        Dim vault As PasswordVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(PasswordVaultFileService.LoadVaultWithPassword(path, FilePassword, vault, reason), reason)
        Return vault
    End Function

    ''' <summary>
    ''' Fails the test with the service's reason text; tests that expect a refused save call the
    ''' file service directly instead.
    ''' </summary>
    Private Shared Sub SavePasswordVault(path As String, vault As PasswordVaultPayload)
        Dim reason As String = Nothing
        Assert.True(PasswordVaultFileService.SaveVaultWithPassword(path, FilePassword, vault, reason), reason)
    End Sub

    ''' <summary>Deletes an entry as the password manager does: the entry goes, a tombstone stays.</summary>
    Private Shared Sub DeleteEntry(vault As PasswordVaultPayload, title As String)
        ' Single throws unless exactly one entry has this title, so a typo fails loudly.
        Dim entry = vault.Entries.Single(Function(item) item.Title = title)
        vault.Entries.Remove(entry)
        ' The tombstone keeps the removed entry's Id and type, the deletion time and the entry's
        ' last update time, which is what other copies receive when they sync.
        vault.Tombstones.Add(New VaultItemTombstonePayload() With {
            .Id = entry.Id,
            .ItemType = entry.ItemType,
            .DeletedAtUtc = DateTime.UtcNow,
            .SourceUpdatedAtUtc = entry.UpdatedAtUtc
        })
    End Sub

    ''' <summary>
    ''' Sorts titles with the default string comparer so assertions do not depend on entry order
    ''' after merges.
    ''' </summary>
    Private Shared Function Titles(vault As PasswordVaultPayload) As String()
        Return vault.Entries.Select(Function(item) item.Title).OrderBy(Function(title) title).ToArray()
    End Function

#Region "Vault files"

    <Fact>
    Public Sub PasswordVaultKeepsEntriesAndRefusesAnotherPassword()
        Dim path = IO.Path.Combine(NewFolder(), "tresor.hpv")
        CreatePasswordVault(path, "Bank")

        Dim loaded = LoadPasswordVault(path)
        Dim entry = Assert.Single(loaded.Entries)
        Assert.Equal("Bank", entry.Title)
        Assert.Equal("Kennwort Bank", Encoding.UTF8.GetString(entry.SecretUtf8))
        ' Creating the file and saving the added entries once yields Revision 1.
        Assert.Equal(1L, loaded.Revision)

        Dim refused As PasswordVaultPayload = Nothing
        Dim reason As String = Nothing
        ' A wrong password must fail the load and leave the out parameter Nothing rather than a
        ' partly filled payload.
        Assert.False(PasswordVaultFileService.LoadVaultWithPassword(path, Encoding.UTF8.GetBytes("falsch"), refused, reason))
        Assert.Null(refused)
    End Sub

    <Fact>
    Public Sub NotesVaultKeepsEntriesAndRefusesAnotherPassword()
        Dim path = IO.Path.Combine(NewFolder(), "notizen.hnv")
        Dim vault As NotesVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(NotesVaultFileService.CreateNewVaultFile(path, Nothing, FilePassword, vault, reason), reason)
        ' The content holds a line feed to show multi-line note bytes survive the round trip
        ' unchanged.
        vault.Entries.Add(New NoteItemPayload() With {.AreaId = vault.Areas(0).Id, .Title = "Einkauf", .ContentUtf8 = Encoding.UTF8.GetBytes("Brot" & vbLf & "Milch")})
        Assert.True(NotesVaultFileService.SaveVaultWithPassword(path, FilePassword, vault, reason), reason)

        Dim loaded As NotesVaultPayload = Nothing
        Assert.True(NotesVaultFileService.LoadVaultWithPassword(path, FilePassword, loaded, reason), reason)
        Assert.Equal("Brot" & vbLf & "Milch", Encoding.UTF8.GetString(Assert.Single(loaded.Entries).ContentUtf8))

        Dim refused As NotesVaultPayload = Nothing
        Assert.False(NotesVaultFileService.LoadVaultWithPassword(path, Encoding.UTF8.GetBytes("falsch"), refused, reason))
    End Sub

    <Fact>
    Public Sub UrlVaultKeepsEntriesAndRefusesAnotherPassword()
        Dim path = IO.Path.Combine(NewFolder(), "urls.huv")
        Dim vault As UrlVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(UrlVaultFileService.CreateNewVaultFile(path, Nothing, FilePassword, vault, reason), reason)
        ' Both the plain URL and the UTF-8 note bytes must survive the round trip.
        vault.Entries.Add(New UrlItemPayload() With {.AreaId = vault.Areas(0).Id, .Title = "Wetter", .Url = "https://wetter.example/", .NoteUtf8 = Encoding.UTF8.GetBytes("morgens")})
        Assert.True(UrlVaultFileService.SaveVaultWithPassword(path, FilePassword, vault, reason), reason)

        Dim loaded As UrlVaultPayload = Nothing
        Assert.True(UrlVaultFileService.LoadVaultWithPassword(path, FilePassword, loaded, reason), reason)
        Dim entry = Assert.Single(loaded.Entries)
        Assert.Equal("https://wetter.example/", entry.Url)
        Assert.Equal("morgens", Encoding.UTF8.GetString(entry.NoteUtf8))

        Dim refused As UrlVaultPayload = Nothing
        Assert.False(UrlVaultFileService.LoadVaultWithPassword(path, Encoding.UTF8.GetBytes("falsch"), refused, reason))
    End Sub

    <Fact>
    Public Sub SaveFromAnOutdatedCopyIsRefused()
        Dim path = IO.Path.Combine(NewFolder(), "tresor.hpv")
        CreatePasswordVault(path, "Bank")
        ' Both copies are loaded from the same saved state before either is changed.
        Dim first = LoadPasswordVault(path)
        Dim second = LoadPasswordVault(path)

        first.Entries(0).Title = "Erste Änderung"
        ' This save succeeds and moves the file past the state both copies were loaded from.
        SavePasswordVault(path, first)

        second.Entries(0).Title = "Zweite Änderung"
        Dim reason As String = Nothing
        ' The second copy still carries the older state, so the service refuses it and the first
        ' change stays on disk.
        Assert.False(PasswordVaultFileService.SaveVaultWithPassword(path, FilePassword, second, reason))
        Assert.Equal("Erste Änderung", LoadPasswordVault(path).Entries(0).Title)
    End Sub

    <Fact>
    Public Sub DuplicatedPasswordEntryGetsItsOwnIdAndSecrets()
        Dim original As New PasswordManagerEntry() With {.Title = "Bank", .UserName = "anna"}
        original.SetPasswordBytes(Encoding.UTF8.GetBytes("geheim"))
        ' Clone must give the copy a new Id and its own password bytes: changing the original
        ' afterwards leaves the copy's secret "geheim".
        Dim duplicate = original.Clone()

        Assert.NotEqual(original.Id, duplicate.Id)
        original.SetPasswordBytes(Encoding.UTF8.GetBytes("neu"))
        Assert.Equal("geheim", Encoding.UTF8.GetString(duplicate.GetPasswordBytesCopy()))

        ' The vault takes both; two entries with one Id it refuses.
        Dim path = IO.Path.Combine(NewFolder(), "tresor.hpv")
        Dim vault = CreatePasswordVault(path)
        For Each entry In {original, duplicate}
            ' Ids are written in "D" form, and GetPasswordBytesCopy hands each payload its own
            ' byte array.
            vault.Entries.Add(New VaultItemPayload() With {.Id = entry.Id.ToString("D"), .AreaId = vault.Areas(0).Id, .Title = entry.Title, .SecretUtf8 = entry.GetPasswordBytesCopy()})
        Next
        SavePasswordVault(path, vault)

        ' Forcing two entries onto one Id makes the save fail with a reason containing "doppelte".
        vault.Entries(1).Id = vault.Entries(0).Id
        Dim reason As String = Nothing
        Assert.False(PasswordVaultFileService.SaveVaultWithPassword(path, FilePassword, vault, reason))
        Assert.Contains("doppelte", reason)
    End Sub

    <Fact>
    Public Sub LocalCleanupEmptiesTheDeleteHistoryAndKeepsABackup()
        Dim path = IO.Path.Combine(NewFolder(), "tresor.hpv")
        Dim vault = CreatePasswordVault(path, "Bank", "Alt")
        DeleteEntry(vault, "Alt")
        SavePasswordVault(path, vault)

        ' Cleanup rewrites the vault file in place and returns a result that names a backup of the
        ' state before it.
        Dim result = PasswordVaultMaintenanceService.CleanupLocalTombstones(path, FilePassword)

        Assert.True(result.Success, result.Message)
        Dim cleaned = LoadPasswordVault(path)
        Assert.Empty(cleaned.Tombstones)
        Assert.Equal({"Bank"}, Titles(cleaned))
        ' A local cleanup raises CleanupGeneration from 0 to 1, and the backup still holds the one
        ' tombstone.
        Assert.Equal(1L, cleaned.CleanupGeneration)
        Assert.Single(LoadPasswordVault(result.LocalBackupPath).Tombstones)
    End Sub

    <Fact>
    Public Sub NotesLocalCleanupEmptiesTheDeleteHistory()
        Dim path = IO.Path.Combine(NewFolder(), "notizen.hnv")
        Dim vault As NotesVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(NotesVaultFileService.CreateNewVaultFile(path, Nothing, FilePassword, vault, reason), reason)
        ' A tombstone with only a type and an update time is enough for the notes cleanup to
        ' remove.
        vault.Tombstones.Add(New VaultItemTombstonePayload() With {.ItemType = "Notes", .SourceUpdatedAtUtc = DateTime.UtcNow.AddMinutes(-1)})
        Assert.True(NotesVaultFileService.SaveVaultWithPassword(path, FilePassword, vault, reason), reason)

        Dim result = NotesVaultMaintenanceService.CleanupLocalTombstones(path, FilePassword)

        Assert.True(result.Success, result.Message)
        Assert.True(NotesVaultFileService.LoadVaultWithPassword(path, FilePassword, vault, reason), reason)
        Assert.Empty(vault.Tombstones)
    End Sub

#End Region

#Region "Online sync"

    ''' <summary>
    ''' Runs the same three-step exchange over FTP, FTPS, password SFTP and key SFTP.
    ''' </summary>
    <Theory>
    <InlineData("FTP")>
    <InlineData("FTPS")>
    <InlineData("SFTP")>
    <InlineData("SFTP-Key")>
    Public Async Function TwoCopiesMergeThroughTheServerAndADeleteSpreads(protocol As String) As Task
        Dim folder = NewFolder()
        Dim first = IO.Path.Combine(folder, "erster.hpv")
        Dim second = IO.Path.Combine(folder, "zweiter.hpv")
        CreatePasswordVault(first, "Alt", "Bank")
        ' The byte copy gives the second file the same vault identity and entries as the first, as
        ' on a second device.
        File.Copy(first, second)
        Dim settings = Storage(protocol)

        Dim created = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", first, FilePassword)
        ' The first sync finds no online file, so it reports Created.
        Assert.True(created.Success AndAlso created.Created, created.Message)

        ' The second device deletes one entry, renames another and adds a third.
        Dim vault = LoadPasswordVault(second)
        DeleteEntry(vault, "Alt")
        Dim bank = vault.Entries.Single(Function(item) item.Title = "Bank")
        bank.Title = "Bank (neu)"
        ' The rename gets a newer update time than the copy already on the server, so the merge
        ' takes the new title.
        bank.UpdatedAtUtc = DateTime.UtcNow
        vault.Entries.Add(New VaultItemPayload() With {.AreaId = vault.Areas(0).Id, .Title = "Mail"})
        SavePasswordVault(second, vault)
        Dim merged = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", second, FilePassword)
        Assert.True(merged.Success, merged.Message)
        ' Merging the second copy with the server must also upload the result, otherwise the first
        ' copy could not pull it.
        Assert.True(merged.OnlineUploaded)

        Dim pulled = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", first, FilePassword)

        Assert.True(pulled.Success, pulled.Message)
        Dim result = LoadPasswordVault(first)
        ' After pulling, the first copy has dropped "Alt" through the tombstone, taken the rename
        ' and gained "Mail", and it keeps exactly one tombstone.
        Assert.Equal({"Bank (neu)", "Mail"}, Titles(result))
        Assert.Single(result.Tombstones)
    End Function

    <Theory>
    <InlineData("FTP")>
    <InlineData("SFTP")>
    Public Async Function OnlineCleanupEmptiesTheDeleteHistoryOnBothSides(protocol As String) As Task
        Dim folder = NewFolder()
        Dim path = IO.Path.Combine(folder, "tresor.hpv")
        Dim vault = CreatePasswordVault(path, "Bank", "Alt")
        DeleteEntry(vault, "Alt")
        SavePasswordVault(path, vault)
        Dim settings = Storage(protocol)
        ' The vault must exist online before an online cleanup can run.
        Assert.True((Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", path, FilePassword)).Success)

        ' Empties the tombstones in both the local file and the online file.
        Dim result = Await PasswordVaultOnlineSyncService.CleanupTombstonesOnlineAsync(settings, "tresor.hpv", path, FilePassword)

        Assert.True(result.Success, result.Message)
        Assert.Empty(LoadPasswordVault(path).Tombstones)
        ' A fresh copy of the vault adopts the online file: its history is empty too.
        Dim other = IO.Path.Combine(folder, "andere.hpv")
        ' With no titles this is a separate empty vault, which adoption then replaces with the
        ' online file.
        CreatePasswordVault(other)
        Dim adopted = Await PasswordVaultOnlineSyncService.AdoptOnlineVaultAsLocalAsync(settings, "tresor.hpv", other, FilePassword)
        Assert.True(adopted.Success, adopted.Message)
        Assert.Empty(LoadPasswordVault(other).Tombstones)
        Assert.Equal({"Bank"}, Titles(LoadPasswordVault(other)))
    End Function

    ''' <summary>
    ''' A copy from before the online cleanup still holds deletion markers: the side with the lower
    ''' CleanupGeneration contributes none, so the history stays empty on both devices.
    ''' </summary>
    <Fact>
    Public Async Function CleanupIsNotUndoneByACopyFromBeforeIt() As Task
        Dim folder = NewFolder()
        Dim settings = Storage("FTP")
        Dim first = IO.Path.Combine(folder, "erster.hpv")
        Dim second = IO.Path.Combine(folder, "zweiter.hpv")
        Dim vault = CreatePasswordVault(first, "Bank", "Alt")
        DeleteEntry(vault, "Alt")
        SavePasswordVault(first, vault)
        ' The copy is taken before any sync, so it still holds the tombstone and CleanupGeneration
        ' 0.
        File.Copy(first, second)
        Assert.True((Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", first, FilePassword)).Success)
        Assert.True((Await PasswordVaultOnlineSyncService.CleanupTombstonesOnlineAsync(settings, "tresor.hpv", first, FilePassword)).Success)

        ' The stale copy syncs first, then the cleaned copy syncs again; neither sync may bring
        ' the tombstone back.
        Dim older = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", second, FilePassword)
        Dim again = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", first, FilePassword)

        Assert.True(older.Success AndAlso again.Success, older.Message & again.Message)
        For Each path In {first, second}
            Dim result = LoadPasswordVault(path)
            Assert.Empty(result.Tombstones)
            Assert.Equal({"Bank"}, Titles(result))
            ' Both copies end with CleanupGeneration 1, so the stale copy adopted the cleaned
            ' generation.
            Assert.Equal(1L, result.CleanupGeneration)
        Next

        ' Repeats the same check for a notes vault, whose tombstone has no Id, only a type and a
        ' deletion time.
        first = IO.Path.Combine(folder, "erster.hnv")
        second = IO.Path.Combine(folder, "zweiter.hnv")
        Dim notes As NotesVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(NotesVaultFileService.CreateNewVaultFile(first, Nothing, FilePassword, notes, reason), reason)
        notes.Entries.Add(New NoteItemPayload() With {.AreaId = notes.Areas(0).Id, .Title = "Einkauf"})
        notes.Tombstones.Add(New VaultItemTombstonePayload() With {.ItemType = "Notes", .DeletedAtUtc = DateTime.UtcNow})
        Assert.True(NotesVaultFileService.SaveVaultWithPassword(first, FilePassword, notes, reason), reason)
        File.Copy(first, second)
        Assert.True((Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", first, FilePassword)).Success)
        Assert.True((Await NotesVaultOnlineSyncService.CleanupTombstonesOnlineAsync(settings, "notizen.hnv", first, FilePassword)).Success)

        Assert.True((Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", second, FilePassword)).Success)
        Assert.True((Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", first, FilePassword)).Success)

        For Each path In {first, second}
            Assert.True(NotesVaultFileService.LoadVaultWithPassword(path, FilePassword, notes, reason), reason)
            Assert.Empty(notes.Tombstones)
            Assert.Equal("Einkauf", Assert.Single(notes.Entries).Title)
        Next
    End Function

    <Fact>
    Public Async Function AnotherVaultIdIsReportedAndCanAdoptTheOnlineVault() As Task
        Dim folder = NewFolder()
        Dim online = IO.Path.Combine(folder, "online.hpv")
        Dim local = IO.Path.Combine(folder, "lokal.hpv")
        Dim onlineVault = CreatePasswordVault(online, "Bank")
        ' Both files are created without a given vault id, and the sync below reports them as
        ' different vaults.
        CreatePasswordVault(local, "Lokal")
        Dim settings = Storage("FTP")
        Assert.True((Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", online, FilePassword)).Success)

        ' The local file has a different VaultId from the online file, so the sync fails with
        ' IsVaultIdMismatch.
        Dim conflict = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", local, FilePassword)

        Assert.False(conflict.Success)
        Assert.True(conflict.IsVaultIdMismatch)
        ' A refused sync leaves the local entries as they were.
        Assert.Equal({"Lokal"}, Titles(LoadPasswordVault(local)))

        ' Adoption replaces the local file with the online vault, taking its VaultId and entries,
        ' and keeps the old local file as a backup.
        Dim adopted = Await PasswordVaultOnlineSyncService.AdoptOnlineVaultAsLocalAsync(settings, "tresor.hpv", local, FilePassword)
        Assert.True(adopted.Success, adopted.Message)
        Dim result = LoadPasswordVault(local)
        Assert.Equal(onlineVault.VaultId, result.VaultId)
        Assert.Equal({"Bank"}, Titles(result))
        Assert.Equal({"Lokal"}, Titles(LoadPasswordVault(adopted.LocalBackupPath)))
    End Function

    <Fact>
    Public Async Function NotesVaultMergesThroughSftp() As Task
        Dim folder = NewFolder()
        Dim first = IO.Path.Combine(folder, "erster.hnv")
        Dim second = IO.Path.Combine(folder, "zweiter.hnv")
        Dim vault As NotesVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(NotesVaultFileService.CreateNewVaultFile(first, Nothing, FilePassword, vault, reason), reason)
        File.Copy(first, second)
        Dim settings = Storage("SFTP-Key")
        ' Key-based SFTP uploads the new, empty notes vault first.
        Assert.True((Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", first, FilePassword)).Success)

        Assert.True(NotesVaultFileService.LoadVaultWithPassword(second, FilePassword, vault, reason), reason)
        vault.Entries.Add(New NoteItemPayload() With {.AreaId = vault.Areas(0).Id, .Title = "Neu"})
        Assert.True(NotesVaultFileService.SaveVaultWithPassword(second, FilePassword, vault, reason), reason)
        ' The second copy adds "Neu"; merging it online and then syncing the first copy must bring
        ' that note over.
        Dim merged = Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", second, FilePassword)
        Assert.True(merged.Success, merged.Message)
        Dim pulled = Await NotesVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "notizen.hnv", first, FilePassword)

        Assert.True(pulled.Success, pulled.Message)
        Assert.True(NotesVaultFileService.LoadVaultWithPassword(first, FilePassword, vault, reason), reason)
        Assert.Equal("Neu", Assert.Single(vault.Entries).Title)
    End Function

    <Fact>
    Public Async Function UrlVaultMergesThroughSftp() As Task
        Dim folder = NewFolder()
        Dim first = IO.Path.Combine(folder, "erster.huv")
        Dim second = IO.Path.Combine(folder, "zweiter.huv")
        Dim vault As UrlVaultPayload = Nothing
        Dim reason As String = Nothing
        Assert.True(UrlVaultFileService.CreateNewVaultFile(first, Nothing, FilePassword, vault, reason), reason)
        File.Copy(first, second)
        Dim settings = Storage("SFTP")
        ' Password SFTP uploads the new, empty URL vault first.
        Assert.True((Await UrlVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "urls.huv", first, FilePassword)).Success)

        Assert.True(UrlVaultFileService.LoadVaultWithPassword(second, FilePassword, vault, reason), reason)
        vault.Entries.Add(New UrlItemPayload() With {.AreaId = vault.Areas(0).Id, .Title = "Neu", .Url = "https://neu.example/"})
        Assert.True(UrlVaultFileService.SaveVaultWithPassword(second, FilePassword, vault, reason), reason)
        ' The URL added in the second copy must reach the first copy after it syncs.
        Dim merged = Await UrlVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "urls.huv", second, FilePassword)
        Assert.True(merged.Success, merged.Message)
        Dim pulled = Await UrlVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "urls.huv", first, FilePassword)

        Assert.True(pulled.Success, pulled.Message)
        Assert.True(UrlVaultFileService.LoadVaultWithPassword(first, FilePassword, vault, reason), reason)
        Assert.Equal("https://neu.example/", Assert.Single(vault.Entries).Url)
    End Function

    <Fact>
    Public Async Function SyncWithAWrongServerPasswordFailsAndLeavesTheVault() As Task
        Dim path = IO.Path.Combine(NewFolder(), "tresor.hpv")
        CreatePasswordVault(path, "Bank")
        ' The raw bytes are kept so later asserts can show that a failed sync did not rewrite the
        ' file at all.
        Dim before = File.ReadAllBytes(path)
        Dim settings = Storage("FTP")
        settings.OnlinePassword = "falsch"

        Dim result = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", path, FilePassword)

        Assert.False(result.Success)
        ' A failure must carry a non-blank message that can be shown to the user.
        Assert.False(String.IsNullOrWhiteSpace(result.Message))
        Assert.Equal(before, File.ReadAllBytes(path))

        ' An SFTP server whose host key is not the one seen before for its address is not trusted.
        settings = Storage("SFTP")
        ' The known-hosts file sits in the app data directory. Its earlier content is saved and
        ' restored in Finally, so this test neither keeps nor loses entries.
        Dim knownHosts = IO.Path.Combine(Core.HeimdallPaths.AppDataDirectory, "SftpKnownHosts.txt")
        Dim knownBefore = If(File.Exists(knownHosts), File.ReadAllText(knownHosts), Nothing)
        Try
            Directory.CreateDirectory(Core.HeimdallPaths.AppDataDirectory)
            ' Writes one entry for this host and port in the form host:port, key type, unpadded
            ' Base64 key; the sync below is expected to fail against it.
            File.WriteAllText(knownHosts, $"{settings.OnlineHost}:{settings.OnlinePort} ssh-ed25519 {Convert.ToBase64String(New Byte(31) {}).TrimEnd("="c)}{Environment.NewLine}")
            result = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(settings, "tresor.hpv", path, FilePassword)
        Finally
            ' Deletes the file when none existed before, otherwise writes the old content back.
            If knownBefore Is Nothing Then File.Delete(knownHosts) Else File.WriteAllText(knownHosts, knownBefore)
        End Try

        Assert.False(result.Success)
        ' The host-key failure must also leave the vault file unchanged byte for byte.
        Assert.Equal(before, File.ReadAllBytes(path))
    End Function

#End Region

#Region "Profile settings"

    ''' <summary>
    ''' As SettingsView and the vault settings views store them, and as the password manager reads
    ''' them back for its sync: storage, file names and preferences live in the profile.
    ''' </summary>
    <Fact>
    Public Async Function SettingsStoredInTheProfileDriveTheSync() As Task
        Dim folder = NewFolder()
        Dim profilePath = IO.Path.Combine(folder, "profil.hdp")
        Dim profilePassword = Encoding.UTF8.GetBytes("Profilpasswort-für-Tresore")
        Dim vaultId = Guid.NewGuid().ToString("D")
        ' Creates a profile whose vault settings use this folder as local storage and the given
        ' VaultId for the password manager.
        ProfileFileService.CreateNewProfileFileWithVaultSettings("Tresorprofil", Nothing, profilePassword, profilePath, folder, "Tresor", vaultId, Guid.NewGuid().ToString("D"), Guid.NewGuid().ToString("D"))
        Dim rootSecret As Byte() = Nothing
        Dim defaultFilePassword As Byte() = Nothing
        ' LoadProfile fills rootSecret and defaultFilePassword through its ByRef arguments; both
        ' are needed below.
        Assert.NotNull(ProfileFileService.LoadProfile(profilePath, profilePassword, rootSecret, defaultFilePassword))

        Dim payload As ProfilePayload = Nothing
        Dim reason As String = Nothing
        Assert.True(ProfileFileService.LoadPayloadWithRootSecret(profilePath, rootSecret, payload, reason), reason)
        ' Storage builds only the online part, so the local storage path is set afterwards.
        payload.Storage = Storage("FTPS")
        payload.Storage.LocalStoragePath = folder
        payload.PasswordManager.OnlineFileName = "profil-tresor.hpv"
        payload.PasswordManagerPreferences.UseOnlineStorage = True
        payload.PasswordManagerPreferences.ClipboardEraseSeconds = 45
        ' The payload is saved with the root secret and then read back, to show these settings
        ' survive storage.
        Assert.True(ProfileFileService.SavePayloadWithRootSecret(profilePath, rootSecret, payload, reason), reason)

        Dim stored As ProfilePayload = Nothing
        Assert.True(ProfileFileService.LoadPayloadWithRootSecret(profilePath, rootSecret, stored, reason), reason)
        Assert.True(stored.PasswordManagerPreferences.UseOnlineStorage)
        Assert.Equal(45, stored.PasswordManagerPreferences.ClipboardEraseSeconds)
        Assert.Equal(vaultId, stored.PasswordManager.VaultId)
        ' The local vault path joins the stored storage folder with the file name the profile
        ' already holds.
        Dim vaultPath = IO.Path.Combine(stored.Storage.LocalStoragePath, stored.PasswordManager.LocalFileName)
        Dim vault As PasswordVaultPayload = Nothing
        ' Creating the file with the profile's VaultId and default file password makes the vault's
        ' id match the profile.
        Assert.True(PasswordVaultFileService.CreateNewVaultFile(vaultPath, stored.PasswordManager.VaultId, defaultFilePassword, vault, reason), reason)
        Assert.Equal(vaultId, vault.VaultId)

        ' The sync takes every setting from the reloaded profile, so a missing field would fail
        ' it; as the first upload it must report Created.
        Dim result = Await PasswordVaultOnlineSyncService.SyncOnlineVaultAsync(stored.Storage, stored.PasswordManager.OnlineFileName, vaultPath, defaultFilePassword)

        Assert.True(result.Success AndAlso result.Created, result.Message)
    End Function

#End Region

End Class
