Imports System.IO
Imports System.Security.Cryptography
Imports WPFLernenUI
Imports Xunit

''' <summary>
''' Round trip of a file sealed with a raw key, with no password or KDF header involved.
''' </summary>
Public Class FileEncryptionTests

    <Fact>
    Public Sub EncryptedFileDecryptsWithItsKeyAndRefusesAnother()
        Dim folder = Directory.CreateTempSubdirectory("heimdall-test-").FullName
        Dim source = Path.Combine(folder, "bericht.txt")
        Dim content = RandomNumberGenerator.GetBytes(5000)
        File.WriteAllBytes(source, content)
        ' EncryptFile gets no KDF info here, so only this exact key can open the result.
        Dim key = HeimdallCrypto.RandomBytes(HeimdallCrypto.KEY_LEN)
        Dim encrypted = Path.Combine(folder, "bericht.hcf")

        HeimdallCrypto.EncryptFile(source, encrypted, key, HeimdallCrypto.TypeFlags.FileData)

        Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
        Using input = File.OpenRead(encrypted), output As New MemoryStream()
            HeimdallCrypto.DecryptEnvelopeFromStream(input, output, key, metadata)
            Assert.Equal(content, output.ToArray())
        End Using
        ' The original file name is stored inside the envelope and comes back through the
        ' metadata.
        Assert.Equal("bericht.txt", metadata.FileName)

        Using input = File.OpenRead(encrypted), output As New MemoryStream()
            ' A second random key of the same length must make decryption throw instead of
            ' returning data.
            Assert.Throws(Of CryptographicException)(
                Function() HeimdallCrypto.DecryptEnvelopeFromStream(input, output, HeimdallCrypto.RandomBytes(HeimdallCrypto.KEY_LEN), metadata))
        End Using
    End Sub

End Class
