Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports WPFLernenUI
Imports WPFLernenUI.Heimdall
Imports WPFLernenUI.Heimdall.Core
Imports Xunit

''' <summary>
''' The file tools' jobs, through the calls EncryptView, DecryptView, RewrapView, ArchiveScannerView,
''' FileBrowserView and FileInformationView make, with Argon2id at its smallest accepted cost.
''' </summary>
Public Class FileToolTests

    ''' <summary>
    ''' Each call creates its own temporary directory, and no test here deletes it afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateTempSubdirectory("heimdall-filetools-").FullName
    End Function

    ''' <summary>
    ''' Derives a key and its KDF header the way EncryptView.BuildEntryWorkingKey does.
    ''' </summary>
    Private Shared Function DeriveNewKey(password As String, ByRef kdfInfo As HeimdallCrypto.KdfHeaderInfo) As Byte()
        ' Salt size, memory, iterations and parallelism all use KeyDerivationService's minimums,
        ' which keeps each Argon2id run short in tests.
        Dim salt = HeimdallCrypto.RandomBytes(KeyDerivationService.MinimumSaltSize)
        ' The KDF info is returned by reference so the caller can write the same parameters into
        ' the file header, where DeriveKeyFromHeader reads them back.
        kdfInfo = New HeimdallCrypto.KdfHeaderInfo With {
            .KdfName = "Argon2id",
            .MemoryKiB = KeyDerivationService.MinimumMemoryKiB,
            .Iterations = KeyDerivationService.MinimumIterations,
            .Parallelism = KeyDerivationService.MinimumParallelism,
            .Salt = salt
        }
        Return KeyDerivationService.DeriveKey(password, salt, kdfInfo.MemoryKiB, kdfInfo.Iterations, kdfInfo.Parallelism)
    End Function

    ''' <summary>
    ''' Derives the key for a file from the KDF data in its header, as DecryptView and RewrapView do.
    ''' </summary>
    Private Shared Function DeriveKeyFromHeader(header As HeimdallCrypto.HeaderInfo, password As String) As Byte()
        ' Fails early unless the header marks a password key derived with Argon2id, because only
        ' then do its KDF fields describe the key.
        Assert.Equal(HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id, header.KeyMode)
        ' Salt and cost come from the file's header, not from test constants, so a wrongly stored
        ' field would yield a wrong key and a failed decryption.
        Return KeyDerivationService.DeriveKey(password, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
    End Function

    Private Shared Function ReadHeader(filePath As String) As HeimdallCrypto.HeaderInfo
        Using stream = File.OpenRead(filePath)
            Return HeimdallCrypto.PeekHeaderFromStream(stream)
        End Using
    End Function

    ''' <summary>
    ''' The plaintext is written under its given name, and the encrypted copy goes beside it with
    ''' the extension replaced, e.g. "Vertrag.pdf" becomes "Vertrag.hcf".
    ''' </summary>
    Private Shared Function EncryptWithPassword(folder As String, name As String, content As Byte(), password As String) As String
        File.WriteAllBytes(Path.Combine(folder, name), content)
        Dim kdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim key = DeriveNewKey(password, kdfInfo)
        Dim target = Path.Combine(folder, Path.GetFileNameWithoutExtension(name) & ".hcf")
        ' Unlike the raw-key test, kdfInfo is passed so the header records how to rederive the key
        ' from the password.
        HeimdallCrypto.EncryptFile(Path.Combine(folder, name), target, key, HeimdallCrypto.TypeFlags.FileData, True, kdfInfo)
        Return target
    End Function

    <Fact>
    Public Sub PasswordEncryptedFileDecryptsWithItsNameAndRefusesAWrongPassword()
        Dim folder = NewFolder()
        Dim content = RandomNumberGenerator.GetBytes(7000)
        Dim encrypted = EncryptWithPassword(folder, "Vertrag.pdf", content, "Richtiges Passwort 1")

        ' Only the first 4096 bytes are handed to TryReadHeader, so the header must be readable
        ' from that prefix alone.
        Dim header = HeimdallCrypto.TryReadHeader(File.ReadAllBytes(encrypted).Take(4096).ToArray())
        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
        Using input = File.OpenRead(encrypted), output As New MemoryStream()
            HeimdallCrypto.DecryptEnvelopeFromStream(input, output, DeriveKeyFromHeader(header, "Richtiges Passwort 1"), metadata)
            Assert.Equal(content, output.ToArray())
            ' Decryption must consume the stream exactly to its end, which is the check the
            ' trailing-bytes test builds on.
            Assert.Equal(input.Length, input.Position)
        End Using
        Assert.Equal("Vertrag.pdf", metadata.FileName)

        Using input = File.OpenRead(encrypted), output As New MemoryStream()
            ' With the same salt, a different password yields a different Argon2id key, and the
            ' envelope must reject it.
            Assert.Throws(Of CryptographicException)(
                Function() HeimdallCrypto.DecryptEnvelopeFromStream(input, output, DeriveKeyFromHeader(header, "Falsches Passwort 1"), metadata))
        End Using
    End Sub

    <Fact>
    Public Sub TwoEntryArchiveIsListedReadAndExtracted()
        Dim folder = NewFolder()
        Dim first = Encoding.UTF8.GetBytes("erster Eintrag")
        Dim second = RandomNumberGenerator.GetBytes(3000)
        File.WriteAllBytes(Path.Combine(folder, "a.txt"), first)
        File.WriteAllBytes(Path.Combine(folder, "b.bin"), second)
        ' The file name on disk differs from the ArchiveName stored in each entry, which lets the
        ' browser assertions below tell the two apart.
        Dim archivePath = Path.Combine(folder, "x7f3.hca")
        Dim kdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim key = DeriveNewKey("Archivpasswort", kdfInfo)

        ' Fast mode: one key and KDF header for every entry, as EncryptView's archive mode writes.
        Using target As New FileStream(archivePath, FileMode.Create)
            For Each name In {"a.txt", "b.bin"}
                ' Both entries share ArchiveId and ArchiveName, and RelativePath carries a folder
                ' prefix that extraction checks later.
                Dim metadata As New HeimdallCrypto.EntryMetadata With {
                    .FileName = name, .RelativePath = "Projekt\" & name, .ArchiveId = "a1", .ArchiveName = "Unterlagen.hca"}
                HeimdallCrypto.AppendEncryptedFileToStream(Path.Combine(folder, name), target, key, HeimdallCrypto.TypeFlags.FileData, metadata, kdfInfo)
            Next
        End Using

        ' The reader gets the password as UTF-8 bytes rather than a key, so it must derive each
        ' entry's key from that entry's KDF header.
        Dim information = FileInformationReader.Read(archivePath, Encoding.UTF8.GetBytes("Archivpasswort"), CancellationToken.None)
        Assert.Equal({"a.txt", "b.bin"}, information.Entries.Select(Function(entry) entry.DisplayName).ToArray())
        Assert.All(information.Entries, Sub(entry) Assert.True(entry.IsSuccess))

        Dim listing = FileBrowserReader.ReadDirectory(folder, CancellationToken.None)
        ' Only one item is listed even though a.txt and b.bin sit in the same folder, so Files
        ' leaves out those plain files.
        Dim item = Assert.Single(listing.Files)
        Assert.True(item.IsArchive)
        FileBrowserReader.ApplyInformation(item, information)
        ' After ApplyInformation the item shows the stored ArchiveName instead of its name on
        ' disk.
        Assert.Equal("Unterlagen.hca", item.DisplayName)
        Assert.Equal("Informationen gelesen", item.Status)
        ' BuildArchiveItems yields one item per entry, two here.
        Assert.Equal(2, FileBrowserReader.BuildArchiveItems(item).Count)

        ' A wrong password fails each entry, and the reader still skips to the second one.
        Dim unreadable = FileInformationReader.Read(archivePath, Encoding.UTF8.GetBytes("anderes Passwort"), CancellationToken.None)
        Assert.Equal(2, unreadable.Entries.Count)
        Assert.DoesNotContain(unreadable.Entries, Function(entry) entry.IsSuccess)
        FileBrowserReader.ApplyInformation(item, unreadable)
        ' The same item that earlier showed "Informationen gelesen" now takes the failed state
        ' from the second read.
        Assert.Equal("Nicht lesbar", item.Status)

        ' ArchiveScannerView extracts an entry from the offset its scan found, up to the envelope end.
        Using archive = File.OpenRead(archivePath), output As New MemoryStream()
            ' Skipping the whole first envelope leaves the stream at the second entry's first
            ' byte.
            HeimdallCrypto.SkipEnvelopeFromStream(archive)
            Dim extracted As HeimdallCrypto.EntryMetadata = Nothing
            ' The header is peeked at that offset, and decryption then starts from the same
            ' position, so the test expects peeking to leave the position unchanged.
            HeimdallCrypto.DecryptEnvelopeFromStream(archive, output, DeriveKeyFromHeader(HeimdallCrypto.PeekHeaderFromStream(archive), "Archivpasswort"), extracted)
            Assert.Equal(second, output.ToArray())
            Assert.Equal("Projekt\b.bin", extracted.RelativePath)
            ' The second entry ends exactly at the end of the archive file.
            Assert.Equal(archive.Length, archive.Position)
        End Using
    End Sub

    <Fact>
    Public Sub RewrappedFileOpensWithTheNewPasswordAndNotTheOld()
        Dim folder = NewFolder()
        Dim content = RandomNumberGenerator.GetBytes(2500)
        Dim encrypted = EncryptWithPassword(folder, "Notiz.txt", content, "altes Passwort")
        Dim rewrapped = Path.Combine(folder, "Notiz.rewrap.hcf")
        Dim newKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim newKey = DeriveNewKey("neues Passwort", newKdfInfo)

        Using source = File.OpenRead(encrypted), target = File.Create(rewrapped)
            ' The old key is rebuilt from the source's own header, while the new key brings a
            ' fresh salt and KDF header for the target.
            Dim oldKey = DeriveKeyFromHeader(HeimdallCrypto.PeekHeaderFromStream(source), "altes Passwort")
            HeimdallCrypto.RewrapEnvelopeFromStream(source, target, oldKey, newKey, newKdfInfo)
            ' Rewrapping must read the single source envelope through to its end.
            Assert.Equal(source.Length, source.Position)
        End Using
        ' ValidateFile must accept the rewrapped file with the new key.
        Assert.True(HeimdallCrypto.ValidateFile(rewrapped, newKey, False).IsSuccess)

        ' The header is read back from the rewrapped file, so the new password is derived with the
        ' salt and cost actually written there.
        Dim header = ReadHeader(rewrapped)
        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
        Using input = File.OpenRead(rewrapped), output As New MemoryStream()
            HeimdallCrypto.DecryptEnvelopeFromStream(input, output, DeriveKeyFromHeader(header, "neues Passwort"), metadata)
            Assert.Equal(content, output.ToArray())
        End Using
        Assert.Equal("Notiz.txt", metadata.FileName)

        Dim withOld = HeimdallCrypto.ValidateFile(rewrapped, DeriveKeyFromHeader(header, "altes Passwort"), False)
        ' The old password run through the new header's salt gives a key the file rejects, and
        ' ValidateFile reports this as a status instead of throwing.
        Assert.Equal(HeimdallCrypto.EnvelopeValidationStatus.KeyOrWrapError, withOld.Status)
    End Sub

    <Fact>
    Public Sub ProfileKeyedArchiveIsRewrappedToAPassword()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "eins.txt"), "eins")
        File.WriteAllText(Path.Combine(folder, "zwei.txt"), "zwei")
        Dim source = Path.Combine(folder, "profil.hca")
        Dim target = Path.Combine(folder, "passwort.hca")
        Dim rootSecret = HeimdallCrypto.RandomBytes(HeimdallCrypto.KEY_LEN)
        Using stream = File.Create(source)
            For Each name In {"eins.txt", "zwei.txt"}
                ' With Nothing as KDF info, each header is written with the LoginDerivedKey mode
                ' that the loop below asserts.
                HeimdallCrypto.AppendEncryptedFileToStream(Path.Combine(folder, name), stream, rootSecret, HeimdallCrypto.TypeFlags.FileData, New HeimdallCrypto.EntryMetadata With {.FileName = name}, Nothing)
            Next
        End Using
        Dim newKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
        Dim newKey = DeriveNewKey("Archiv neu", newKdfInfo)

        ' ArchiveRewrapView: entries keyed with the profile's root secret take it as the old key.
        Using input = File.OpenRead(source), output = File.Create(target)
            ' Envelopes are rewrapped one after another until the input ends; each call must leave
            ' the stream at the next envelope's start, or the loop would misread the archive or
            ' never finish.
            While input.Position < input.Length
                Assert.Equal(HeimdallCrypto.KeySourceMode.LoginDerivedKey, HeimdallCrypto.PeekHeaderFromStream(input).KeyMode)
                HeimdallCrypto.RewrapEnvelopeFromStream(input, output, rootSecret, newKey, newKdfInfo)
            End While
        End Using

        ' Reading the target with only the new password shows that every entry now carries a
        ' password KDF header.
        Dim information = FileInformationReader.Read(target, Encoding.UTF8.GetBytes("Archiv neu"), CancellationToken.None)
        ' Only successful entries are compared, and both names must appear in write order.
        Assert.Equal({"eins.txt", "zwei.txt"}, information.Entries.Where(Function(entry) entry.IsSuccess).Select(Function(entry) entry.DisplayName).ToArray())
    End Sub

    <Fact>
    Public Sub FileWithTrailingBytesIsRefused()
        Dim folder = NewFolder()
        Dim encrypted = EncryptWithPassword(folder, "Liste.csv", Encoding.UTF8.GetBytes("a;b;c"), "Passwort")
        Using stream As New FileStream(encrypted, FileMode.Append)
            ' Three extra bytes are appended after the single envelope.
            stream.Write({1, 2, 3}, 0, 3)
        End Using

        Dim information = FileInformationReader.Read(encrypted, Encoding.UTF8.GetBytes("Passwort"), CancellationToken.None)
        ' The reader reports exactly one entry and marks it failed even though the password is
        ' correct.
        Assert.False(Assert.Single(information.Entries).IsSuccess)

        ' DecryptView and RewrapView refuse the file when the envelope ends before the stream does.
        Using input = File.OpenRead(encrypted), output As New MemoryStream()
            ' Decryption itself does not throw; it stops at the envelope end, and Nothing is
            ' accepted for the metadata.
            HeimdallCrypto.DecryptEnvelopeFromStream(input, output, DeriveKeyFromHeader(ReadHeader(encrypted), "Passwort"), Nothing)
            ' The position stops three bytes short of the length, which is the mismatch the views
            ' check for.
            Assert.Equal(input.Length - 3, input.Position)
        End Using
    End Sub

    <Fact>
    Public Sub OfficeDocumentPropertiesAreReported()
        ' A minimal .docx is built by hand as a ZIP holding six XML parts: core and app
        ' properties, comments, hyperlink relationships, people and the document body.
        Dim document = Path.Combine(NewFolder(), "Angebot.docx")
        Dim parts As New Dictionary(Of String, String) From {
            {"docProps/core.xml", "<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:creator>Erika Muster</dc:creator><dc:title>Angebot 2024</dc:title></cp:coreProperties>"},
            {"docProps/app.xml", "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/extended-properties""><Company>Beispiel GmbH</Company></Properties>"},
            {"word/comments.xml", "<w:comments xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:comment w:id=""0"" w:author=""Max Prüfer""><w:p><w:r><w:t>Preis intern prüfen</w:t></w:r></w:p></w:comment></w:comments>"},
            {"word/_rels/document.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/hyperlink"" Target=""file://server/intern/preise.xlsx"" TargetMode=""External""/></Relationships>"},
            {"word/people.xml", "<w15:people xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml""><w15:person w15:author=""Lea Lektor""/></w15:people>"},
            {"word/document.xml", "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:ins w:id=""1"" w:author=""Max Prüfer""><w:r><w:t>neu</w:t></w:r></w:ins></w:p></w:body></w:document>"}
        }
        Using zip = ZipFile.Open(document, ZipArchiveMode.Create)
            For Each part In parts
                Using writer As New StreamWriter(zip.CreateEntry(part.Key).Open())
                    writer.Write(part.Value)
                End Using
            Next
        End Using

        ' Inspect reads the document straight from disk; no key or password is involved.
        Dim report = MetadataInspectionService.Inspect(document)

        ' Each finding becomes a tuple of category, name, value and severity, so each
        ' Assert.Contains checks all four at once.
        Dim found = report.Items.Select(Function(item) (item.Category, item.Name, item.Value, item.Severity)).ToList()
        Assert.Contains(("Persönlich", "Ersteller", "Erika Muster", MetadataRiskLevel.PrivateData), found)
        ' The title is expected at Notice level, while the author, company, comment text,
        ' hyperlink and people are all expected as PrivateData.
        Assert.Contains(("Dokument", "Dokument: title", "Angebot 2024", MetadataRiskLevel.Notice), found)
        Assert.Contains(("Persönlich", "Unternehmen", "Beispiel GmbH", MetadataRiskLevel.PrivateData), found)
        Assert.Contains(("Kommentare", "Gespeicherter Kommentartext", "Preis intern prüfen", MetadataRiskLevel.PrivateData), found)
        ' This finding comes from the relationships part, where the hyperlink's TargetMode is
        ' External.
        Assert.Contains(("Verknüpfungen", "Externer Hyperlink", "file://server/intern/preise.xlsx", MetadataRiskLevel.PrivateData), found)
        ' The author of the tracked insertion in the document body is reported as the editor of a
        ' Word change.
        Assert.Contains(("Persönlich", "Bearbeiter einer Word-Änderung", "Max Prüfer", MetadataRiskLevel.PrivateData), found)
        Assert.Contains(("Persönlich", "Kommentierende Person: Name/Kennung", "Lea Lektor", MetadataRiskLevel.PrivateData), found)
        ' None of the six parts may produce a warning.
        Assert.Empty(report.Warnings)
    End Sub

End Class
