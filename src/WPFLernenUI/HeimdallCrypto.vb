' Encrypts and decrypts single entries in a binary envelope made of a plaintext header, a
' truncated HMAC-SHA256 header tag, an optional AES-GCM metadata block, and content split into
' AES-GCM chunks of 4 MiB. Each entry gets a random 32-byte DEK, which is wrapped with AES-GCM
' under the caller's 32-byte key; HKDF-SHA256 then derives separate metadata, content and header
' keys from that DEK. The byte-array and file wrappers delegate to the stream routines
' EncryptStream, ReadEnvelopePrefix with DecryptContentChunks, RewrapEnvelopeFromStream and
' ValidateStream. These share ReadHeaderBody, SerializeHeaderBody and ValidateHeaderBasics, so
' writer and reader agree on one field order. A reader must unwrap the DEK and verify the header
' tag before it reads the metadata and content that follow. Key buffers are zeroed in Finally
' blocks when a call ends.
Imports WPFLernenUI.Heimdall
Imports System.IO
Imports System.Security.Cryptography

Namespace Global.WPFLernenUI
Public Module HeimdallCrypto
    ''' <summary>
    ''' These four ASCII bytes are written first and compared on read, and ReadHeaderBody rejects
    ''' anything else.
    ''' </summary>
    Public Const MAGIC As String = "HCF6"
    ''' <summary>
    ''' Readers accept only this exact version byte, so changing it makes envelopes written with the
    ''' old value unreadable by this module.
    ''' </summary>
    Public Const VERSION As Byte = 6
    ''' <summary>
    ''' This is the only value ValidateHeaderBasics accepts for HeaderInfo.WrapAlgo.
    ''' </summary>
    Public Const WRAP_ALGO_AES_GCM As Byte = 2

    Public Const ENTRY_ID_LEN As Integer = 16
    ''' <summary>
    ''' The same 12-byte length is used for the DEK wrap nonce, the metadata nonce and the content
    ''' nonce base.
    ''' </summary>
    Public Const NONCE_LEN As Integer = 12
    ''' <summary>
    ''' AES-GCM tags and the truncated header HMAC are both this length.
    ''' </summary>
    Public Const TAG_LEN As Integer = 16
    Public Const DEK_LEN As Integer = 32
    ''' <summary>
    ''' User keys must be exactly this long because they serve directly as the AES-256-GCM key that
    ''' wraps the DEK.
    ''' </summary>
    Public Const KEY_LEN As Integer = 32

    ''' <summary>
    ''' Each chunk holds 4,194,304 bytes. ValidateHeaderBasics requires this exact value in every
    ''' header, so the chunk size is part of the format and not a tuning knob.
    ''' </summary>
    Public Const CONTENT_CHUNK_SIZE As Integer = 4 * 1024 * 1024

    ''' <summary>
    ''' This is the leading byte of the serialized metadata plaintext, and DeserializeMetadata
    ''' rejects any other value.
    ''' </summary>
    Private Const METADATA_FORMAT_VERSION As Byte = 3
    ''' <summary>
    ''' This 32-byte array is left at default values and used as the HKDF extract salt, both by
    ''' DeriveSubkeysFromDek and as the fallback in HkdfExtractSha256.
    ''' </summary>
    Private ReadOnly HKDF_SALT_ZERO(31) As Byte
    ''' <summary>
    ''' Sets the buffer size of the file streams and of the skip and copy loops, 1,048,576 bytes.
    ''' </summary>
    Private Const COPY_BUFFER_SIZE As Integer = 1024 * 1024

    ''' <summary>
    ''' The flag is written as one byte into the header and into both AAD blocks. ReadHeaderBody
    ''' casts the raw byte without checking it against these members.
    ''' </summary>
    Public Enum TypeFlags As Byte
        FileData = 1
        ProfileJson = 2
        GenericData = 3
    End Enum

    ''' <summary>
    ''' The mode is serialized as one byte. Only 0 and 1 pass ValidateHeaderBasics, and 1 makes the
    ''' header carry a KDF block.
    ''' </summary>
    Public Enum KeySourceMode As Byte
        RawKey = 0
        DirectPasswordArgon2id = 1
        ' The 32-byte session root secret used directly as the key: stored as RawKey.
        LoginKey = RawKey
        ''' <summary>
        ''' This member also equals 0, so once a header is read back it cannot tell RawKey, LoginKey
        ''' and LoginDerivedKey apart.
        ''' </summary>
        LoginDerivedKey = RawKey
    End Enum

    ''' <summary>
    ''' Each non-Ok value names the ValidateStream stage that failed, and the stages run in the
    ''' order these values are numbered.
    ''' </summary>
    Public Enum EnvelopeValidationStatus
        Ok = 0
        StructureError = 1
        KeyOrWrapError = 2
        HeaderError = 3
        MetadataError = 4
        ContentError = 5
    End Enum

    ''' <summary>
    ''' This is the in-memory form of the header. SerializeHeaderBody writes all fields except
    ''' HeaderTag and ContentTag in a fixed order, and ReadHeaderBody reads them back in that order.
    ''' </summary>
    Public NotInheritable Class HeaderInfo
        Property TypeFlag As TypeFlags
        Property EntryId() As Byte()
        Property KeyMode As KeySourceMode = KeySourceMode.RawKey
        Property KdfName As String
        Property KdfMemoryKiB As Integer
        Property KdfIterations As Integer
        Property KdfParallelism As Integer
        Property KdfSalt() As Byte()

        ''' <summary>
        ''' The wrap algorithm, nonce, wrapped DEK and wrap tag hold the DEK encrypted under the
        ''' caller's key. Rewrapping replaces the last three, along with the KDF fields and
        ''' HeaderTag.
        ''' </summary>
        Property WrapAlgo As Byte
        Property WrapNonce() As Byte()
        Property WrappedDek() As Byte()
        Property WrappedDekTag() As Byte()

        ''' <summary>
        ''' When this is False, the metadata nonce and tag must be empty, MetadataLength must be
        ''' zero, and no metadata block follows the header tag.
        ''' </summary>
        Property HasEncryptedMetadata As Boolean
        Property MetadataNonce() As Byte()
        Property MetadataLength As UInt32
        Property MetadataTag() As Byte()

        Property ContentNonce() As Byte()
        Property ContentLength As UInt64
        Property ContentChunkSize As UInt32
        Property ContentChunkCount As UInt64
        ''' <summary>
        ''' Must stay empty in this format: ValidateHeaderBasics fills Nothing with an empty array
        ''' and rejects any non-empty value.
        ''' </summary>
        Property ContentTag() As Byte()
        ''' <summary>
        ''' Holds the 16-byte truncated HMAC-SHA256 over the serialized header body. It is written
        ''' right after the body and is not part of the body it covers.
        ''' </summary>
        Property HeaderTag() As Byte()
    End Class

    ''' <summary>
    ''' Holds the plaintext of the optional metadata block. Empty strings are serialized as absent,
    ''' so they come back as Nothing after a round trip.
    ''' </summary>
    Public NotInheritable Class EntryMetadata
        Property FileName As String
        Property RelativePath As String
        Property SourceHint As String
        Property CreatedUtcTicks As Long?
        Property ModifiedUtcTicks As Long?
        Property Attributes As Integer?
        Property BatchId As String
        Property ArchiveId As String
        Property ArchiveName As String
    End Class

    Public NotInheritable Class EnvelopeValidationResult
        Property Status As EnvelopeValidationStatus
        Property Message As String
        Property Header As HeaderInfo
        Property Metadata As EntryMetadata

        ReadOnly Property IsSuccess As Boolean
            Get
                Return Status = EnvelopeValidationStatus.Ok
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds Argon2id parameters that are only recorded in the header. This module never runs the
    ''' KDF itself; the caller passes the already derived 32-byte key.
    ''' </summary>
    Public NotInheritable Class KdfHeaderInfo
        Property KdfName As String
        Property MemoryKiB As Integer
        Property Iterations As Integer
        Property Parallelism As Integer
        Property Salt() As Byte()
    End Class

    Public NotInheritable Class FileEnvelope
        Property Header As HeaderInfo
        Property MetadataCipher() As Byte()
        Property PayloadCipher() As Byte()
    End Class

    ''' <summary>
    ''' A metadata block is created only when the name has non-whitespace text; otherwise the
    ''' envelope has no metadata block at all.
    ''' </summary>
    Public Function EncryptBytes(plainData() As Byte, key() As Byte, typeFlag As TypeFlags, Optional originalName As String = Nothing) As Byte()
        Dim metadata As EntryMetadata = Nothing
        If Not String.IsNullOrWhiteSpace(originalName) Then
            metadata = New EntryMetadata() With {
                .FileName = originalName
            }
        End If

        Return EncryptBytesWithMetadata(plainData, key, typeFlag, metadata)
    End Function

    ''' <summary>
    ''' Keeps both the plaintext and the envelope in memory. The MemoryStream over the input is
    ''' seekable, which EncryptStream needs in order to know the content length up front.
    ''' </summary>
    Public Function EncryptBytesWithMetadata(
        plainData() As Byte,
        key() As Byte,
        typeFlag As TypeFlags,
        Optional metadata As EntryMetadata = Nothing,
        Optional kdfInfo As KdfHeaderInfo = Nothing
        ) As Byte()
        If plainData Is Nothing Then
            Throw New ArgumentNullException(NameOf(plainData))
        End If

        ValidateUserKey(key)

        Using inputStream As New MemoryStream(plainData, False),
              outputStream As New MemoryStream()

            EncryptStream(inputStream, outputStream, key, typeFlag, metadata, kdfInfo)
            Return outputStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' originalName receives Nothing when the envelope has no metadata or the metadata has no file
    ''' name.
    ''' </summary>
    Public Function DecryptBytes(encryptedData() As Byte, key() As Byte, ByRef originalName As String) As Byte()
        Dim metadata As EntryMetadata = Nothing
        Dim decryptedData = DecryptBytesWithMetadata(encryptedData, key, metadata)
        originalName = metadata?.FileName
        Return decryptedData
    End Function

    ''' <summary>
    ''' Decrypts one complete envelope held in memory and, unlike the stream routines, requires that
    ''' nothing follows it.
    ''' </summary>
    Public Function DecryptBytesWithMetadata(encryptedData() As Byte, key() As Byte, ByRef metadata As EntryMetadata) As Byte()
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New ArgumentException("Datei leer.", NameOf(encryptedData))
        End If

        ValidateUserKey(key)

        Using inputStream As New MemoryStream(encryptedData, False),
              outputStream As New MemoryStream()

            DecryptEnvelopeFromStream(inputStream, outputStream, key, metadata)

            ' After DecryptEnvelopeFromStream returns, the position marks the envelope's end, so
            ' any remaining byte is data beyond a single envelope.
            If inputStream.Position <> inputStream.Length Then
                Throw New InvalidDataException("Unerwartete Zusatzdaten hinter dem Envelope.")
            End If

            Return outputStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' An empty buffer produces a result instead of an exception. requireEndOfStream is passed as
    ''' True, so trailing bytes are reported as a StructureError.
    ''' </summary>
    Public Function ValidateEnvelope(encryptedData() As Byte, key() As Byte, Optional validateContent As Boolean = True) As EnvelopeValidationResult
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Return New EnvelopeValidationResult() With {
                .Status = EnvelopeValidationStatus.StructureError,
                .Message = "Datei leer."
            }
        End If

        Using inputStream As New MemoryStream(encryptedData, False)
            Return ValidateStream(inputStream, key, validateContent, True)
        End Using
    End Function

    ''' <summary>
    ''' Only the key wrapping changes. The DEK, the metadata ciphertext and every content chunk are
    ''' carried over byte for byte.
    ''' </summary>
    Public Function RewrapEnvelope(
        encryptedData() As Byte,
        oldKey() As Byte,
        newKey() As Byte,
        Optional newKdfInfo As KdfHeaderInfo = Nothing
        ) As Byte()
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New ArgumentException("Datei leer.", NameOf(encryptedData))
        End If

        Using inputStream As New MemoryStream(encryptedData, False),
              outputStream As New MemoryStream()

            RewrapEnvelopeFromStream(inputStream, outputStream, oldKey, newKey, newKdfInfo)

            If inputStream.Position <> inputStream.Length Then
                Throw New InvalidDataException("Unerwartete Zusatzdaten hinter dem Envelope.")
            End If

            Return outputStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Encrypts from the input's current position to its end and writes one envelope: header body,
    ''' header tag, optional metadata cipher, then the chunks. The input must be seekable because
    ''' ContentLength and ContentChunkCount are inside the authenticated header, which is written
    ''' before any content.
    ''' </summary>
    Public Sub EncryptStream(
        inputStream As Stream,
        destinationStream As Stream,
        key() As Byte,
        typeFlag As TypeFlags,
        Optional metadata As EntryMetadata = Nothing,
        Optional kdfInfo As KdfHeaderInfo = Nothing
        )
        ValidateReadableSeekableInput(inputStream)
        ValidateWritableDestination(destinationStream)
        ValidateUserKey(key)

        Dim metadataPlain() As Byte = Nothing
        Dim metadataCipher() As Byte = Array.Empty(Of Byte)()

        Dim dek() As Byte = Nothing
        Dim kek() As Byte = Nothing
        Dim keyMetadata() As Byte = Nothing
        Dim keyContent() As Byte = Nothing
        Dim keyHeader() As Byte = Nothing

        Try
            ' Only the bytes after the current position are encrypted. For example, a 10 MiB
            ' stream positioned at 1 MiB yields 9,437,184 content bytes.
            Dim remainingLength As Long = inputStream.Length - inputStream.Position
            If remainingLength < 0 Then
                Throw New InvalidDataException("Eingabestream besitzt eine ungültige Position.")
            End If

            Dim contentLengthValue As ULong = CType(remainingLength, ULong)

            ' Each call draws a fresh random DEK, so the derived subkeys differ between envelopes
            ' even under the same user key.
            dek = RandomBytes(DEK_LEN)
            ' Works on a clone of the caller's key, so the Finally block can zero the KEK without
            ' wiping the caller's array.
            kek = NormalizeWorkingKey(key)

            DeriveSubkeysFromDek(dek, keyMetadata, keyContent, keyHeader)

            Dim wrapNonce() As Byte = RandomBytes(NONCE_LEN)
            Dim wrappedDekTag(TAG_LEN - 1) As Byte
            Dim wrappedDekCipher(DEK_LEN - 1) As Byte

            ' The DEK is wrapped without associated data. The header tag computed later covers the
            ' wrap nonce, the wrapped DEK and its tag.
            Using wrapAes As New AesGcm(kek, TAG_LEN)
                wrapAes.Encrypt(wrapNonce, dek, wrappedDekCipher, wrappedDekTag, Nothing)
            End Using

            ' KeyMode becomes DirectPasswordArgon2id whenever kdfInfo is given.
            ' SerializeHeaderBody then demands the name Argon2id, positive cost values and a salt
            ' of at least 16 bytes through ValidateHeaderBasics.
            Dim header As New HeaderInfo With {
                .TypeFlag = typeFlag,
                .EntryId = RandomBytes(ENTRY_ID_LEN),
                .KeyMode = If(kdfInfo Is Nothing, KeySourceMode.RawKey, KeySourceMode.DirectPasswordArgon2id),
                .KdfName = If(kdfInfo Is Nothing, Nothing, kdfInfo.KdfName),
                .KdfMemoryKiB = If(kdfInfo Is Nothing, 0, kdfInfo.MemoryKiB),
                .KdfIterations = If(kdfInfo Is Nothing, 0, kdfInfo.Iterations),
                .KdfParallelism = If(kdfInfo Is Nothing, 0, kdfInfo.Parallelism),
                .KdfSalt = If(kdfInfo Is Nothing OrElse kdfInfo.Salt Is Nothing, Array.Empty(Of Byte)(), CType(kdfInfo.Salt.Clone(), Byte())),
                .WrapAlgo = WRAP_ALGO_AES_GCM,
                .WrapNonce = wrapNonce,
                .WrappedDek = wrappedDekCipher,
                .WrappedDekTag = wrappedDekTag,
                .HasEncryptedMetadata = metadata IsNot Nothing,
                .MetadataNonce = Array.Empty(Of Byte)(),
                .MetadataLength = 0UI,
                .MetadataTag = Array.Empty(Of Byte)(),
                .ContentNonce = CreateContentNonceBase(),
                .ContentLength = contentLengthValue,
                .ContentChunkSize = CType(CONTENT_CHUNK_SIZE, UInt32),
                .ContentChunkCount = CalculateChunkCount(contentLengthValue, CType(CONTENT_CHUNK_SIZE, UInt32)),
                .ContentTag = Array.Empty(Of Byte)()
            }

            ' Metadata is encrypted before the header tag is computed, because the header body
            ' includes the metadata nonce, length and tag.
            If header.HasEncryptedMetadata Then
                metadataPlain = SerializeMetadata(metadata)
                header.MetadataNonce = RandomBytes(NONCE_LEN)
                ' In GCM the ciphertext is as long as the plaintext, so MetadataLength also tells
                ' readers how many cipher bytes follow the header tag.
                header.MetadataLength = CType(metadataPlain.Length, UInt32)
                header.MetadataTag = New Byte(TAG_LEN - 1) {}

                If metadataPlain.Length = 0 Then
                    metadataCipher = Array.Empty(Of Byte)()
                Else
                    ReDim metadataCipher(metadataPlain.Length - 1)
                End If

                ' The AAD is built only after MetadataNonce and MetadataLength are set, because it
                ' contains both. MetadataTag is an output of the encryption and is not part of the
                ' AAD.
                Dim metadataAad = SerializeMetadataAad(header)
                Try
                    Using metadataAes As New AesGcm(keyMetadata, TAG_LEN)
                        metadataAes.Encrypt(header.MetadataNonce, metadataPlain, metadataCipher, header.MetadataTag, metadataAad)
                    End Using
                Finally
                    SecureZero(metadataAad)
                End Try
            End If

            ' The tag is computed after every serialized field is final. Changing any of them
            ' afterwards would make VerifyHeaderTag fail on read.
            header.HeaderTag = ComputeHeaderTag(header, keyHeader)

            ' The prefix goes first and the chunks second, because readers parse in exactly this
            ' order.
            WriteEnvelopePrefix(destinationStream, header, metadataCipher)
            WriteEncryptedContentChunks(inputStream, destinationStream, header, keyContent)
        Finally
            ' Zeroing runs on success and on failure. SecureZero ignores arrays that were never
            ' assigned.
            SecureZero(metadataPlain)
            SecureZero(metadataCipher)
            SecureZero(dek)
            SecureZero(kek)
            SecureZero(keyMetadata)
            SecureZero(keyContent)
            SecureZero(keyHeader)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the parsed header, and ReadEnvelopePrefix fills metadata. Each chunk is written to
    ''' the destination as soon as its own tag verifies, so a later failure can leave earlier
    ''' plaintext already written.
    ''' </summary>
    Public Function DecryptEnvelopeFromStream(
        sourceStream As Stream,
        destinationStream As Stream,
        key() As Byte,
        ByRef metadata As EntryMetadata
        ) As HeaderInfo
        ValidateReadableInput(sourceStream)
        ValidateWritableDestination(destinationStream)
        ValidateUserKey(key)

        Dim header As HeaderInfo = Nothing
        Dim keyContent() As Byte = Nothing

        Try
            ReadEnvelopePrefix(sourceStream, key, header, metadata, keyContent)
            DecryptContentChunks(sourceStream, destinationStream, header, keyContent)
            Return header
        Catch ex As CryptographicException
            Throw New CryptographicException("Entschlüsselung fehlgeschlagen (Key falsch oder Datei manipuliert).", ex)
        Finally
            SecureZero(keyContent)
        End Try
    End Function

    ''' <summary>
    ''' Reads the envelope from the source's current position and leaves the source just after it,
    ''' so the caller can check for trailing data.
    ''' </summary>
    Public Function RewrapEnvelopeFromStream(
        sourceStream As Stream,
        destinationStream As Stream,
        oldKey() As Byte,
        newKey() As Byte,
        Optional newKdfInfo As KdfHeaderInfo = Nothing
        ) As HeaderInfo
        ValidateReadableInput(sourceStream)
        ValidateWritableDestination(destinationStream)
        ValidateUserKey(oldKey)
        ValidateUserKey(newKey)

        Dim header As HeaderInfo = Nothing
        Dim metadataCipher() As Byte = Nothing
        Dim oldKek() As Byte = Nothing
        Dim dek() As Byte = Nothing
        Dim newKek() As Byte = Nothing
        Dim keyMetadata() As Byte = Nothing
        Dim keyContent() As Byte = Nothing
        Dim keyHeader() As Byte = Nothing

        Try
            ' leaveOpen is True so that disposing the reader does not close the source, which is
            ' read further below.
            Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
                header = ReadHeaderBody(br)
                header.HeaderTag = br.ReadBytes(TAG_LEN)
                If header.HeaderTag.Length <> TAG_LEN Then
                    Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
                End If
            End Using

            oldKek = NormalizeWorkingKey(oldKey)
            Try
                dek = UnwrapDek(header, oldKek)
            Catch ex As CryptographicException
                Throw New CryptographicException("DEK-Wrapping fehlgeschlagen.", ex)
            End Try

            DeriveSubkeysFromDek(dek, keyMetadata, keyContent, keyHeader)
            ' The tag is checked against the old header before anything is changed, so a modified
            ' header is rejected instead of being signed anew.
            VerifyHeaderTag(header, keyHeader)

            ' The metadata cipher is copied without decryption. Its AAD covers magic, version,
            ' type flag, entry id, metadata flag, nonce and length, and rewrapping changes none of
            ' these, so the stored tag stays valid.
            metadataCipher = ReadMetadataCipher(sourceStream, header)

            ' A fresh wrap nonce is drawn, so rewrapping under an unchanged key does not reuse the
            ' stored nonce.
            header.WrapNonce = RandomBytes(NONCE_LEN)
            newKek = NormalizeWorkingKey(newKey)

            header.WrappedDek = New Byte(DEK_LEN - 1) {}
            header.WrappedDekTag = New Byte(TAG_LEN - 1) {}

            Using wrapAes As New AesGcm(newKek, TAG_LEN)
                wrapAes.Encrypt(header.WrapNonce, dek, header.WrappedDek, header.WrappedDekTag, Nothing)
            End Using

            ' The KDF fields are set or cleared before the tag is recomputed, because they belong
            ' to the header body.
            ApplyKdfInfoToHeader(header, newKdfInfo)
            header.HeaderTag = ComputeHeaderTag(header, keyHeader)

            WriteEnvelopePrefix(destinationStream, header, metadataCipher)
            ' Chunks are copied with only their lengths checked. The content AAD contains no wrap
            ' or KDF field, so the existing chunk tags still verify under the new header.
            CopyEncryptedContentChunks(sourceStream, destinationStream, header)

            Return header
        Finally
            SecureZero(metadataCipher)
            SecureZero(oldKek)
            SecureZero(dek)
            SecureZero(newKek)
            SecureZero(keyMetadata)
            SecureZero(keyContent)
            SecureZero(keyHeader)
        End Try
    End Function

    ''' <summary>
    ''' Returns the header without using any key, so none of its fields are authenticated. The
    ''' stream position is restored even when parsing throws.
    ''' </summary>
    Public Function PeekHeaderFromStream(sourceStream As Stream) As HeaderInfo
        ValidateReadableInput(sourceStream)

        If Not sourceStream.CanSeek Then
            Throw New NotSupportedException("PeekHeaderFromStream benötigt einen seekbaren Stream.")
        End If

        Dim start As Long = sourceStream.Position

        Try
            Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
                Dim header As HeaderInfo = ReadHeaderBody(br)
                header.HeaderTag = br.ReadBytes(TAG_LEN)
                If header.HeaderTag.Length <> TAG_LEN Then
                    Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
                End If

                Return header
            End Using
        Finally
            sourceStream.Position = start
        End Try
    End Function

    ''' <summary>
    ''' Moves past one whole envelope using only the header's lengths, so the next envelope in a
    ''' concatenated stream can be read. No key is used and nothing is authenticated.
    ''' </summary>
    Public Function SkipEnvelopeFromStream(sourceStream As Stream) As HeaderInfo
        ValidateReadableInput(sourceStream)

        Dim header As HeaderInfo

        Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
            header = ReadHeaderBody(br)
            header.HeaderTag = br.ReadBytes(TAG_LEN)
            If header.HeaderTag.Length <> TAG_LEN Then
                Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
            End If
        End Using

        If header.HasEncryptedMetadata Then
            SkipExactly(sourceStream, header.MetadataLength)
        End If

        ' Each stored 4-byte chunk length is checked against the header before the cipher bytes
        ' and the tag are skipped.
        SkipEncryptedContentChunks(sourceStream, header)

        Return header
    End Function

    ''' <summary>
    ''' Runs the same stages as decryption but turns each failing stage into a status and message
    ''' instead of throwing. Exceptions of types not caught below still propagate. With
    ''' validateContent False, chunks are only length-checked and skipped.
    ''' </summary>
    Public Function ValidateStream(
        sourceStream As Stream,
        key() As Byte,
        Optional validateContent As Boolean = True,
        Optional requireEndOfStream As Boolean = False
        ) As EnvelopeValidationResult
        Dim result As New EnvelopeValidationResult() With {
            .Status = EnvelopeValidationStatus.StructureError,
            .Message = "Unbekannter Fehler."
        }

        If sourceStream Is Nothing OrElse Not sourceStream.CanRead Then
            result.Message = "Quellstream ist nicht lesbar."
            Return result
        End If

        ' A wrong key length is reported as KeyOrWrapError, not thrown.
        Try
            ValidateUserKey(key)
        Catch ex As Exception
            result.Status = EnvelopeValidationStatus.KeyOrWrapError
            result.Message = ex.Message
            Return result
        End Try

        Dim header As HeaderInfo = Nothing
        Dim metadataCipher() As Byte = Nothing
        Dim kek() As Byte = Nothing
        Dim dek() As Byte = Nothing
        Dim keyMetadata() As Byte = Nothing
        Dim keyContent() As Byte = Nothing
        Dim keyHeader() As Byte = Nothing

        Try
            Try
                Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
                    header = ReadHeaderBody(br)
                    header.HeaderTag = br.ReadBytes(TAG_LEN)
                    If header.HeaderTag.Length <> TAG_LEN Then
                        Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
                    End If
                End Using

                result.Header = header
            Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse
                                       TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is EndOfStreamException

                result.Status = EnvelopeValidationStatus.StructureError
                result.Message = ex.Message
                Return result
            End Try

            Try
                kek = NormalizeWorkingKey(key)
                dek = UnwrapDek(header, kek)
            Catch ex As CryptographicException
                result.Status = EnvelopeValidationStatus.KeyOrWrapError
                result.Message = "DEK-Wrapping fehlgeschlagen."
                Return result
            End Try

            ' Subkey derivation and the header-tag check share one catch, so a failure here is
            ' reported as HeaderError.
            Try
                DeriveSubkeysFromDek(dek, keyMetadata, keyContent, keyHeader)
                VerifyHeaderTag(header, keyHeader)
            Catch ex As CryptographicException
                result.Status = EnvelopeValidationStatus.HeaderError
                result.Message = "Header-Authentifizierung fehlgeschlagen."
                Return result
            End Try

            Try
                metadataCipher = ReadMetadataCipher(sourceStream, header)

                If header.HasEncryptedMetadata Then
                    result.Metadata = DecryptMetadata(header, metadataCipher, keyMetadata)
                Else
                    result.Metadata = Nothing
                End If
            Catch ex As CryptographicException
                result.Status = EnvelopeValidationStatus.MetadataError
                result.Message = "Metadaten-Entschlüsselung fehlgeschlagen."
                Return result
            Catch ex As InvalidDataException
                result.Status = EnvelopeValidationStatus.MetadataError
                result.Message = ex.Message
                Return result
            End Try

            Try
                If validateContent Then
                    ' Decrypting into Stream.Null verifies every chunk tag while discarding the
                    ' plaintext.
                    DecryptContentChunks(sourceStream, Stream.Null, header, keyContent)
                Else
                    SkipEncryptedContentChunks(sourceStream, header)
                End If
            Catch ex As CryptographicException
                result.Status = EnvelopeValidationStatus.ContentError
                result.Message = "Content-Entschlüsselung fehlgeschlagen."
                Return result
            Catch ex As InvalidDataException
                result.Status = EnvelopeValidationStatus.ContentError
                result.Message = ex.Message
                Return result
            Catch ex As EndOfStreamException
                result.Status = EnvelopeValidationStatus.ContentError
                result.Message = "Content ist unvollständig."
                Return result
            End Try

            ' Non-seekable streams skip this check because their total length is unknown.
            If requireEndOfStream AndAlso sourceStream.CanSeek AndAlso sourceStream.Position <> sourceStream.Length Then
                result.Status = EnvelopeValidationStatus.StructureError
                result.Message = "Unerwartete Zusatzdaten hinter dem Envelope."
                Return result
            End If

            result.Status = EnvelopeValidationStatus.Ok
            result.Message = If(validateContent,
                            "Header, Metadata und Content geprüft.",
                            "Header, Metadata und Content-Struktur geprüft.")
            Return result
        Finally
            SecureZero(metadataCipher)
            SecureZero(kek)
            SecureZero(dek)
            SecureZero(keyMetadata)
            SecureZero(keyContent)
            SecureZero(keyHeader)
        End Try
    End Function

    ''' <summary>
    ''' Encrypts into a uniquely named temp file next to the target and moves it over outputPath
    ''' only after the whole envelope is written and flushed, so a failure leaves any existing
    ''' output file as it was.
    ''' </summary>
    Public Sub EncryptFile(
        inputPath As String,
        outputPath As String,
        key() As Byte,
        typeFlag As TypeFlags,
        Optional encryptFileName As Boolean = True,
        Optional kdfInfo As KdfHeaderInfo = Nothing,
        Optional batchId As String = Nothing
        )
        If String.IsNullOrWhiteSpace(inputPath) Then
            Throw New ArgumentException("Eingabedatei fehlt.", NameOf(inputPath))
        End If

        If Not File.Exists(inputPath) Then
            Throw New FileNotFoundException("Eingabedatei wurde nicht gefunden.", inputPath)
        End If

        If String.IsNullOrWhiteSpace(outputPath) Then
            Throw New ArgumentException("Ausgabedatei fehlt.", NameOf(outputPath))
        End If

        ' Only the leaf name of inputPath is stored; directory parts are not recorded.
        Dim metadata As New EntryMetadata() With {
        .FileName = Path.GetFileName(inputPath),
        .BatchId = batchId
    }

        Dim outputDirectory As String = Path.GetDirectoryName(outputPath)
        If Not String.IsNullOrWhiteSpace(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        ' For example, an output path report.bin becomes report.bin.encrypt.<32 hex digits>.tmp.
        ' It sits in the same directory as the target.
        Dim tempPath As String = outputPath & ".encrypt." & Guid.NewGuid().ToString("N") & ".tmp"

        Try
            Using inputStream As New FileStream(
                inputPath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                COPY_BUFFER_SIZE,
                FileOptions.SequentialScan),
            outputStream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                COPY_BUFFER_SIZE,
                FileOptions.SequentialScan)

                EncryptStream(inputStream, outputStream, key, typeFlag, metadata, kdfInfo)
                ' Flush(True) also asks the operating system to write its buffers to disk before
                ' the rename.
                outputStream.Flush(True)
            End Using

            ' The move replaces an existing file at outputPath.
            File.Move(tempPath, outputPath, True)
        Finally
            ' After a successful move the temp file no longer exists, so this cleanup only acts
            ' after a failure. Errors during deletion are swallowed so they do not replace the
            ' original exception.
            Try
                If File.Exists(tempPath) Then
                    File.Delete(tempPath)
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts into outputDirectory and returns the full path written. The name comes from the
    ''' metadata, else from fallbackFileName, else from the input name without its extension.
    ''' </summary>
    Public Function DecryptFile(
        inputPath As String,
        outputDirectory As String,
        key() As Byte,
        Optional fallbackFileName As String = Nothing
        ) As String
        If String.IsNullOrWhiteSpace(inputPath) Then
            Throw New ArgumentException("Eingabedatei fehlt.", NameOf(inputPath))
        End If

        If Not File.Exists(inputPath) Then
            Throw New FileNotFoundException("Eingabedatei wurde nicht gefunden.", inputPath)
        End If

        If String.IsNullOrWhiteSpace(outputDirectory) Then
            Throw New ArgumentException("Ausgabeordner fehlt.", NameOf(outputDirectory))
        End If

        Directory.CreateDirectory(outputDirectory)

        Dim metadata As EntryMetadata = Nothing
        Dim header As HeaderInfo = Nothing
        Dim keyContent() As Byte = Nothing
        Dim finalPath As String = Nothing
        Dim tempPath As String = Nothing

        Using inputStream As New FileStream(
        inputPath,
        FileMode.Open,
        FileAccess.Read,
        FileShare.Read,
        COPY_BUFFER_SIZE,
        FileOptions.SequentialScan)

            Try
                ReadEnvelopePrefix(inputStream, key, header, metadata, keyContent)

                Dim leafFileName As String =
                If(Not String.IsNullOrWhiteSpace(metadata?.FileName),
                   metadata.FileName,
                   fallbackFileName)

                If String.IsNullOrWhiteSpace(leafFileName) Then
                    leafFileName = Path.GetFileNameWithoutExtension(inputPath)
                End If

                ' The name from the metadata is reduced to a leaf before it is combined with
                ' outputDirectory. For example, "../../notes.txt" becomes "notes.txt".
                leafFileName = MakeSafeLeafFileName(leafFileName)
                finalPath = Path.Combine(outputDirectory, leafFileName)

                tempPath = finalPath & ".decrypt." & Guid.NewGuid().ToString("N") & ".tmp"

                Using outputStream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                COPY_BUFFER_SIZE,
                FileOptions.SequentialScan)

                    ' Output goes to the temp file first, so a failing chunk leaves no partial
                    ' file under finalPath.
                    DecryptContentChunks(inputStream, outputStream, header, keyContent)
                    outputStream.Flush(True)
                End Using

                ' Trailing bytes are only detected after decryption. They still reject the file,
                ' and the temp file is deleted.
                If inputStream.Position <> inputStream.Length Then
                    Throw New InvalidDataException("Unerwartete Zusatzdaten hinter dem Envelope.")
                End If

                ' The move replaces any existing file of that name. Setting tempPath to Nothing
                ' afterwards tells the Finally block there is nothing left to delete.
                File.Move(tempPath, finalPath, True)
                tempPath = Nothing

                Return finalPath

            Finally
                ' keyContent was handed over by ReadEnvelopePrefix and is owned here, so it is
                ' zeroed on every exit.
                SecureZero(keyContent)

                If Not String.IsNullOrWhiteSpace(tempPath) Then
                    Try
                        If File.Exists(tempPath) Then
                            File.Delete(tempPath)
                        End If
                    Catch
                    End Try
                End If
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Replaces the file in place through a temp file. The content ciphertext stays the same and
    ''' only the header changes.
    ''' </summary>
    Public Sub RewrapFile(
        filePath As String,
        oldKey() As Byte,
        newKey() As Byte,
        Optional newKdfInfo As KdfHeaderInfo = Nothing
        )
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("Dateipfad fehlt.", NameOf(filePath))
        End If

        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("Datei wurde nicht gefunden.", filePath)
        End If

        Dim tempPath As String = filePath & ".rewrap." & Guid.NewGuid().ToString("N") & ".tmp"

        Try
            Using inputStream As New FileStream(
                filePath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                COPY_BUFFER_SIZE,
                FileOptions.SequentialScan),
            outputStream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                COPY_BUFFER_SIZE,
                FileOptions.SequentialScan)

                RewrapEnvelopeFromStream(inputStream, outputStream, oldKey, newKey, newKdfInfo)

                If inputStream.Position <> inputStream.Length Then
                    Throw New InvalidDataException("Unerwartete Zusatzdaten hinter dem Envelope.")
                End If

                outputStream.Flush(True)
            End Using

            File.Move(tempPath, filePath, True)
        Finally
            Try
                If File.Exists(tempPath) Then
                    File.Delete(tempPath)
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A missing file or blank path becomes a StructureError result. Other errors raised while
    ''' opening an existing file still throw.
    ''' </summary>
    Public Function ValidateFile(
        filePath As String,
        key() As Byte,
        Optional validateContent As Boolean = True
        ) As EnvelopeValidationResult
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return New EnvelopeValidationResult() With {
            .Status = EnvelopeValidationStatus.StructureError,
            .Message = "Datei wurde nicht gefunden."
        }
        End If

        Using inputStream As New FileStream(
        filePath,
        FileMode.Open,
        FileAccess.Read,
        FileShare.Read,
        COPY_BUFFER_SIZE,
        FileOptions.SequentialScan)

            Return ValidateStream(inputStream, key, validateContent, True)
        End Using
    End Function

    ''' <summary>
    ''' Parses the header and tag without a key, so nothing is authenticated. Malformed input throws
    ''' InvalidDataException or EndOfStreamException instead of returning Nothing.
    ''' </summary>
    Public Function TryReadHeader(encryptedData() As Byte) As HeaderInfo
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New ArgumentException("Datei leer.", NameOf(encryptedData))
        End If

        Using m As New MemoryStream(encryptedData, False),
              br As New BinaryReader(m, Text.Encoding.UTF8, True)

            Dim header As HeaderInfo = ReadHeaderBody(br)

            header.HeaderTag = br.ReadBytes(TAG_LEN)
            If header.HeaderTag.Length <> TAG_LEN Then
                Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
            End If

            Return header
        End Using
    End Function

    ''' <summary>
    ''' Authenticates the header and decrypts only the metadata block; content chunks are not read.
    ''' Returns Nothing when the envelope has no metadata.
    ''' </summary>
    Public Function TryReadMetadata(encryptedData() As Byte, key() As Byte) As EntryMetadata
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New ArgumentException("Datei leer.", NameOf(encryptedData))
        End If

        Dim metadata As EntryMetadata = Nothing
        Dim header As HeaderInfo = Nothing
        Dim keyContent() As Byte = Nothing

        Using inputStream As New MemoryStream(encryptedData, False)
            Try
                ReadEnvelopePrefix(inputStream, key, header, metadata, keyContent)
                Return metadata
            Finally
                SecureZero(keyContent)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Appends one envelope at the destination's current position. On any failure the stream is
    ''' truncated back to that position and the exception is rethrown, so earlier envelopes stay
    ''' intact.
    ''' </summary>
    Public Sub AppendEncryptedFileToStream(
    inputPath As String,
    destinationStream As Stream,
    key() As Byte,
    typeFlag As TypeFlags,
    Optional metadata As EntryMetadata = Nothing,
    Optional kdfInfo As KdfHeaderInfo = Nothing)
        If String.IsNullOrWhiteSpace(inputPath) Then
            Throw New ArgumentException("Eingabedatei fehlt.", NameOf(inputPath))
        End If

        If Not File.Exists(inputPath) Then
            Throw New FileNotFoundException("Eingabedatei wurde nicht gefunden.", inputPath)
        End If

        ValidateWritableDestination(destinationStream)
        If Not destinationStream.CanSeek Then
            Throw New InvalidOperationException("Der Archiv-Zielstream muss seekbar sein, damit ein fehlgeschlagener Eintrag sauber zurückgerollt werden kann.")
        End If

        Dim startPosition As Long = destinationStream.Position

        Try
            Using inputStream As New FileStream(
            inputPath,
            FileMode.Open,
            FileAccess.Read,
            FileShare.Read,
            COPY_BUFFER_SIZE,
            FileOptions.SequentialScan)

                EncryptStream(inputStream, destinationStream, key, typeFlag, metadata, kdfInfo)
            End Using

            destinationStream.Flush()

        Catch
            Try
                ' Errors during rollback are swallowed so that the original exception is the one
                ' rethrown.
                destinationStream.SetLength(startPosition)
                destinationStream.Position = startPosition
                destinationStream.Flush()
            Catch
            End Try

            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Performs one HKDF-SHA256 extract with the module's salt, then three expands labelled
    ''' metadata, content and header, each producing 32 bytes. The outputs are new arrays that the
    ''' caller owns and must zero.
    ''' </summary>
    Public Sub DeriveSubkeysFromDek(
        dek() As Byte,
        ByRef keyMetadata() As Byte,
        ByRef keyContent() As Byte,
        ByRef keyHeader() As Byte
        )
        If dek Is Nothing OrElse dek.Length <> DEK_LEN Then
            Throw New ArgumentException("DEK ungültig (32 Byte).", NameOf(dek))
        End If

        Dim prk() As Byte = Nothing
        Dim infoMeta() As Byte = Nothing
        Dim infoContent() As Byte = Nothing
        Dim infoHeader() As Byte = Nothing

        Try
            prk = HkdfExtractSha256(HKDF_SALT_ZERO, dek)

            infoMeta = Text.Encoding.UTF8.GetBytes("metadata")
            infoContent = Text.Encoding.UTF8.GetBytes("content")
            infoHeader = Text.Encoding.UTF8.GetBytes("header")

            keyMetadata = HkdfExpandSha256(prk, infoMeta, DEK_LEN)
            keyContent = HkdfExpandSha256(prk, infoContent, DEK_LEN)
            keyHeader = HkdfExpandSha256(prk, infoHeader, DEK_LEN)
        Finally
            SecureZero(prk)
            SecureZero(infoMeta)
            SecureZero(infoContent)
            SecureZero(infoHeader)
        End Try
    End Sub

    ''' <summary>
    ''' Only the length is checked, and any 32 bytes are accepted as a key.
    ''' </summary>
    Private Sub ValidateUserKey(key() As Byte)
        If key Is Nothing OrElse key.Length <> KEY_LEN Then
            Throw New ArgumentException("Key muss genau 32 Byte lang sein.", NameOf(key))
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy so the working KEK can be zeroed without wiping the caller's array.
    ''' </summary>
    Private Function NormalizeWorkingKey(key() As Byte) As Byte()
        ValidateUserKey(key)
        Return CType(key.Clone(), Byte())
    End Function

    Private Sub ValidateReadableInput(inputStream As Stream)
        If inputStream Is Nothing Then
            Throw New ArgumentNullException(NameOf(inputStream))
        End If

        If Not inputStream.CanRead Then
            Throw New InvalidOperationException("Quellstream ist nicht lesbar.")
        End If
    End Sub

    Private Sub ValidateReadableSeekableInput(inputStream As Stream)
        ValidateReadableInput(inputStream)

        If Not inputStream.CanSeek Then
            Throw New InvalidOperationException("Der Eingabestream muss seekbar sein, damit die Content-Länge vor dem Header feststeht.")
        End If
    End Sub

    Private Sub ValidateWritableDestination(destinationStream As Stream)
        If destinationStream Is Nothing Then
            Throw New ArgumentNullException(NameOf(destinationStream))
        End If

        If Not destinationStream.CanWrite Then
            Throw New InvalidOperationException("Zielstream ist nicht schreibbar.")
        End If
    End Sub

    ''' <summary>
    ''' Does ceiling division without overflow: ((n - 1) \ size) + 1. With 4 MiB chunks, 0 bytes
    ''' gives 0 chunks, 4,194,304 gives 1, and 10,485,760 gives 3.
    ''' </summary>
    Private Function CalculateChunkCount(contentLength As ULong, chunkSize As UInt32) As ULong
        If chunkSize = 0UI Then
            Throw New ArgumentOutOfRangeException(NameOf(chunkSize))
        End If

        If contentLength = 0UL Then
            Return 0UL
        End If

        Dim chunkSizeValue As ULong = CType(chunkSize, ULong)
        Return ((contentLength - 1UL) \ chunkSizeValue) + 1UL
    End Function

    ''' <summary>
    ''' Only the first 4 bytes are random; the last 8 are left for BuildChunkNonce to fill with the
    ''' chunk index.
    ''' </summary>
    Private Function CreateContentNonceBase() As Byte()
        Dim nonce(NONCE_LEN - 1) As Byte

        RandomNumberGenerator.Fill(nonce.AsSpan(0, 4))

        For i As Integer = 4 To NONCE_LEN - 1
            nonce(i) = 0
        Next

        Return nonce
    End Function

    ''' <summary>
    ''' Copies the base and writes chunkIndex big-endian into bytes 4 to 11, keeping the 4 random
    ''' bytes, so each chunk of an envelope gets a distinct nonce. For example, index 258 (0x0102)
    ''' sets byte 10 to 0x01 and byte 11 to 0x02.
    ''' </summary>
    Private Function BuildChunkNonce(baseNonce() As Byte, chunkIndex As ULong) As Byte()
        If baseNonce Is Nothing OrElse baseNonce.Length <> NONCE_LEN Then
            Throw New InvalidDataException("Content-Nonce ungültig.")
        End If

        Dim nonce() As Byte = CType(baseNonce.Clone(), Byte())

        For i As Integer = 0 To 7
            nonce(NONCE_LEN - 1 - i) = CByte((chunkIndex >> (8 * i)) And &HFFUL)
        Next

        Return nonce
    End Function

    ''' <summary>
    ''' Derives each chunk's plaintext length from the header alone, so a stored length can be
    ''' checked against it. For example, ContentLength 10,485,760 gives 4,194,304 for chunks 0 and
    ''' 1, and 2,097,152 for chunk 2, where processedPlain is 8,388,608.
    ''' </summary>
    Private Function GetExpectedChunkLength(header As HeaderInfo, chunkIndex As ULong, processedPlain As ULong) As Integer
        If chunkIndex >= header.ContentChunkCount Then
            Throw New InvalidDataException("Chunk-Index außerhalb des erwarteten Bereichs.")
        End If

        If processedPlain > header.ContentLength Then
            Throw New InvalidDataException("Content-Länge ist inkonsistent.")
        End If

        Dim remaining As ULong = header.ContentLength - processedPlain
        Dim chunkSize As ULong = CType(header.ContentChunkSize, ULong)
        Dim expected As ULong = If(remaining > chunkSize, chunkSize, remaining)

        ' Zero would mean there are more chunks than data, and the Integer bound keeps the value
        ' usable as an array length.
        If expected = 0UL OrElse expected > Integer.MaxValue Then
            Throw New InvalidDataException("Chunk-Länge ungültig.")
        End If

        Return CInt(expected)
    End Function

    ''' <summary>
    ''' Writes the header body, the 16-byte header tag and, when HasEncryptedMetadata is set,
    ''' exactly MetadataLength cipher bytes.
    ''' </summary>
    Private Sub WriteEnvelopePrefix(
        destinationStream As Stream,
        header As HeaderInfo,
        metadataCipher() As Byte
        )
        ValidateHeaderBasics(header)

        If header.HeaderTag Is Nothing OrElse header.HeaderTag.Length <> TAG_LEN Then
            Throw New InvalidDataException("Header-Tag ungültig.")
        End If

        Dim headerBodyPlain() As Byte = SerializeHeaderBody(header)

        Try
            Using bw As New BinaryWriter(destinationStream, Text.Encoding.UTF8, True)
                bw.Write(headerBodyPlain)
                bw.Write(header.HeaderTag)

                If header.HasEncryptedMetadata Then
                    If metadataCipher Is Nothing Then
                        Throw New InvalidDataException("MetadataCipher fehlt.")
                    End If

                    If metadataCipher.Length <> CType(header.MetadataLength, Long) Then
                        Throw New InvalidDataException("MetadataCipher Länge passt nicht zum Header.")
                    End If

                    bw.Write(metadataCipher)
                Else
                    ' An empty cipher array is tolerated when there is no metadata, because
                    ' EncryptStream passes Array.Empty by default.
                    If metadataCipher IsNot Nothing AndAlso metadataCipher.Length > 0 Then
                        Throw New InvalidDataException("MetadataCipher vorhanden obwohl Header keine Metadaten erwartet.")
                    End If
                End If
            End Using
        Finally
            SecureZero(headerBodyPlain)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the header and tag, unwraps the DEK, verifies the header tag, then reads and decrypts
    ''' the metadata, leaving the stream at the first content chunk. Only the content subkey leaves
    ''' this method, and the caller must zero it.
    ''' </summary>
    Private Sub ReadEnvelopePrefix(
    sourceStream As Stream,
    key() As Byte,
    ByRef header As HeaderInfo,
    ByRef metadata As EntryMetadata,
    ByRef keyContent() As Byte
    )
        ValidateReadableInput(sourceStream)
        ValidateUserKey(key)

        ' The outputs are reset first so a failed call does not leave values from an earlier call
        ' in the caller's variables.
        header = Nothing
        metadata = Nothing
        keyContent = Nothing

        Dim metadataCipher() As Byte = Nothing
        Dim kek() As Byte = Nothing
        Dim dek() As Byte = Nothing
        Dim keyMetadata() As Byte = Nothing
        Dim derivedKeyContent() As Byte = Nothing
        Dim keyHeader() As Byte = Nothing

        Try
            Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
                header = ReadHeaderBody(br)
                header.HeaderTag = br.ReadBytes(TAG_LEN)
                If header.HeaderTag.Length <> TAG_LEN Then
                    Throw New InvalidDataException("Header-Tag fehlt oder ist zu kurz.")
                End If
            End Using

            kek = NormalizeWorkingKey(key)

            Try
                dek = UnwrapDek(header, kek)
            Catch ex As CryptographicException
                Throw New CryptographicException("DEK-Wrapping fehlgeschlagen.", ex)
            End Try

            DeriveSubkeysFromDek(dek, keyMetadata, derivedKeyContent, keyHeader)
            ' The tag is verified before any metadata is read, so the metadata length and nonce
            ' used below come from an authenticated header.
            VerifyHeaderTag(header, keyHeader)

            metadataCipher = ReadMetadataCipher(sourceStream, header)

            If header.HasEncryptedMetadata Then
                metadata = DecryptMetadata(header, metadataCipher, keyMetadata)
            Else
                metadata = Nothing
            End If

            ' Ownership of the key passes to the caller. Clearing the local stops the Finally
            ' block from zeroing the array just handed out.
            keyContent = derivedKeyContent
            derivedKeyContent = Nothing

        Finally
            SecureZero(metadataCipher)
            SecureZero(kek)
            SecureZero(dek)
            SecureZero(keyMetadata)
            SecureZero(derivedKeyContent)
            SecureZero(keyHeader)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty array both when there is no metadata and when MetadataLength is zero.
    ''' </summary>
    Private Function ReadMetadataCipher(sourceStream As Stream, header As HeaderInfo) As Byte()
        If Not header.HasEncryptedMetadata Then
            Return Array.Empty(Of Byte)()
        End If

        ' MetadataLength is a UInt32, and values above Integer.MaxValue cannot become an array
        ' size.
        If CType(header.MetadataLength, Long) > Integer.MaxValue Then
            Throw New InvalidDataException("Metadatenblock zu groß.")
        End If

        Dim metadataLengthInt As Integer = CInt(header.MetadataLength)
        If metadataLengthInt = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Dim metadataCipher() As Byte = New Byte(metadataLengthInt - 1) {}
        ReadExactly(sourceStream, metadataCipher, 0, metadataLengthInt)
        Return metadataCipher
    End Function

    ''' <summary>
    ''' Decrypts with the metadata subkey and the same AAD layout EncryptStream used. A wrong tag
    ''' throws CryptographicException before DeserializeMetadata runs.
    ''' </summary>
    Private Function DecryptMetadata(
        header As HeaderInfo,
        metadataCipher() As Byte,
        keyMetadata() As Byte
        ) As EntryMetadata
        If Not header.HasEncryptedMetadata Then
            Return Nothing
        End If

        If metadataCipher Is Nothing Then
            Throw New InvalidDataException("Metadatenblock fehlt.")
        End If

        If CType(header.MetadataLength, Long) > Integer.MaxValue Then
            Throw New InvalidDataException("Metadatenblock zu groß.")
        End If

        If metadataCipher.Length <> CInt(header.MetadataLength) Then
            Throw New InvalidDataException("Metadatenlänge ungültig.")
        End If

        ' GCM output is as long as its input. An empty cipher yields an empty plaintext, which
        ' DeserializeMetadata turns into an empty EntryMetadata.
        Dim metadataPlain() As Byte = If(metadataCipher.Length = 0,
                                     Array.Empty(Of Byte)(),
                                     New Byte(metadataCipher.Length - 1) {})

        Dim metadataAad = SerializeMetadataAad(header)

        Try
            Using metadataAes As New AesGcm(keyMetadata, TAG_LEN)
                metadataAes.Decrypt(header.MetadataNonce, metadataCipher, header.MetadataTag, metadataPlain, metadataAad)
            End Using

            Return DeserializeMetadata(metadataPlain)
        Finally
            SecureZero(metadataAad)
            SecureZero(metadataPlain)
        End Try
    End Function

    ''' <summary>
    ''' Writes each chunk as a 4-byte little-endian length, the ciphertext and its 16-byte tag, so
    ''' each chunk adds 20 bytes. For example, 10 MiB of input gives 3 chunks and 60 bytes of
    ''' framing.
    ''' </summary>
    Private Sub WriteEncryptedContentChunks(
        inputStream As Stream,
        destinationStream As Stream,
        header As HeaderInfo,
        keyContent() As Byte
        )
        ' Empty content has no chunks at all, so the envelope ends right after the prefix.
        If header.ContentChunkCount = 0UL Then
            If header.ContentLength <> 0UL Then
                Throw New InvalidDataException("ContentChunkCount passt nicht zur ContentLength.")
            End If

            Return
        End If

        ' Buffers are sized to the smaller of ContentLength and 4 MiB, so a 100-byte input
        ' allocates two 100-byte buffers instead of two 4 MiB ones.
        Dim chunkCapacity As Integer = CInt(If(header.ContentLength < CType(CONTENT_CHUNK_SIZE, ULong),
                                           header.ContentLength,
                                           CType(CONTENT_CHUNK_SIZE, ULong)))

        Dim plainBuffer(chunkCapacity - 1) As Byte
        Dim cipherBuffer(chunkCapacity - 1) As Byte

        Dim processedPlain As ULong = 0UL

        Try
            Using bw As New BinaryWriter(destinationStream, Text.Encoding.UTF8, True),
              contentAes As New AesGcm(keyContent, TAG_LEN)

                For chunkIndex As ULong = 0UL To header.ContentChunkCount - 1UL
                    Dim plainLength As Integer = GetExpectedChunkLength(header, chunkIndex, processedPlain)

                    ' Throws if the input ends before the length recorded in the header, for
                    ' example when it shrank after its length was taken.
                    ReadExactly(inputStream, plainBuffer, 0, plainLength)

                    Dim tag(TAG_LEN - 1) As Byte
                    Dim nonce() As Byte = Nothing
                    Dim aad() As Byte = Nothing

                    Try
                        nonce = BuildChunkNonce(header.ContentNonce, chunkIndex)
                        ' The AAD binds each chunk to this header, its index and its length, so a
                        ' chunk that is moved, dropped or taken from another envelope fails its
                        ' tag.
                        aad = BuildChunkAad(header, chunkIndex, CType(plainLength, UInt32))

                        contentAes.Encrypt(
                        nonce,
                        plainBuffer.AsSpan(0, plainLength),
                        cipherBuffer.AsSpan(0, plainLength),
                        tag,
                        aad)

                        bw.Write(CType(plainLength, UInt32))
                        destinationStream.Write(cipherBuffer, 0, plainLength)
                        bw.Write(tag)

                        processedPlain += CType(plainLength, ULong)

                    Finally
                        SecureZero(tag)
                        SecureZero(nonce)
                        SecureZero(aad)

                        ' Only the used part of the reused buffers is cleared for each chunk; the
                        ' whole buffers are cleared in the outer Finally.
                        CryptographicOperations.ZeroMemory(plainBuffer.AsSpan(0, plainLength))
                        CryptographicOperations.ZeroMemory(cipherBuffer.AsSpan(0, plainLength))
                    End Try
                Next
            End Using

            If processedPlain <> header.ContentLength Then
                Throw New InvalidDataException("Geschriebene Content-Länge ist inkonsistent.")
            End If

        Finally
            SecureZero(plainBuffer)
            SecureZero(cipherBuffer)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors WriteEncryptedContentChunks. The expected length comes from the header, the stored
    ''' length must match it, and each chunk's tag is verified before its plaintext is written.
    ''' </summary>
    Private Sub DecryptContentChunks(
        sourceStream As Stream,
        destinationStream As Stream,
        header As HeaderInfo,
        keyContent() As Byte
        )
        If header.ContentChunkCount = 0UL Then
            If header.ContentLength <> 0UL Then
                Throw New InvalidDataException("ContentChunkCount passt nicht zur ContentLength.")
            End If

            Return
        End If

        Dim chunkCapacity As Integer = CInt(If(header.ContentLength < CType(CONTENT_CHUNK_SIZE, ULong),
                                               header.ContentLength,
                                               CType(CONTENT_CHUNK_SIZE, ULong)))

        Dim cipherBuffer(chunkCapacity - 1) As Byte
        Dim plainBuffer(chunkCapacity - 1) As Byte

        Dim processedPlain As ULong = 0UL

        Try
            Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True),
              contentAes As New AesGcm(keyContent, TAG_LEN)

                For chunkIndex As ULong = 0UL To header.ContentChunkCount - 1UL
                    Dim plainLength As Integer = GetExpectedChunkLength(header, chunkIndex, processedPlain)
                    ' BinaryReader reads little-endian, which matches the BinaryWriter on the
                    ' encrypt side.
                    Dim chunkLengthStored As UInt32 = br.ReadUInt32()

                    If chunkLengthStored <> CType(plainLength, UInt32) Then
                        Throw New InvalidDataException($"Chunk {chunkIndex} besitzt eine ungültige Länge.")
                    End If

                    ReadExactly(sourceStream, cipherBuffer, 0, plainLength)

                    ' ReadBytes returns fewer than 16 bytes at the end of the stream instead of
                    ' throwing, hence the explicit length check.
                    Dim tag() As Byte = br.ReadBytes(TAG_LEN)
                    If tag.Length <> TAG_LEN Then
                        SecureZero(tag)
                        Throw New InvalidDataException($"Chunk {chunkIndex}: GCM-Tag fehlt oder ist zu kurz.")
                    End If

                    Dim nonce() As Byte = Nothing
                    Dim aad() As Byte = Nothing

                    Try
                        nonce = BuildChunkNonce(header.ContentNonce, chunkIndex)
                        ' The AAD is built from the stored length, which equals plainLength after
                        ' the check above.
                        aad = BuildChunkAad(header, chunkIndex, chunkLengthStored)

                        contentAes.Decrypt(
                        nonce,
                        cipherBuffer.AsSpan(0, plainLength),
                        tag,
                        plainBuffer.AsSpan(0, plainLength),
                        aad)

                        destinationStream.Write(plainBuffer, 0, plainLength)

                        processedPlain += CType(plainLength, ULong)

                    Finally
                        SecureZero(tag)
                        SecureZero(nonce)
                        SecureZero(aad)

                        CryptographicOperations.ZeroMemory(cipherBuffer.AsSpan(0, plainLength))
                        CryptographicOperations.ZeroMemory(plainBuffer.AsSpan(0, plainLength))
                    End Try
                Next
            End Using

            If processedPlain <> header.ContentLength Then
                Throw New InvalidDataException("Entschlüsselte Content-Länge ist inkonsistent.")
            End If

        Finally
            SecureZero(cipherBuffer)
            SecureZero(plainBuffer)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the chunk framing without a key. Lengths are checked against the header, while cipher
    ''' bytes and tags are skipped unread.
    ''' </summary>
    Private Sub SkipEncryptedContentChunks(sourceStream As Stream, header As HeaderInfo)
        If header.ContentChunkCount = 0UL Then
            If header.ContentLength <> 0UL Then
                Throw New InvalidDataException("ContentChunkCount passt nicht zur ContentLength.")
            End If

            Return
        End If

        Dim processedPlain As ULong = 0UL

        Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True)
            For chunkIndex As ULong = 0UL To header.ContentChunkCount - 1UL
                Dim plainLength As Integer = GetExpectedChunkLength(header, chunkIndex, processedPlain)
                Dim chunkLengthStored As UInt32 = br.ReadUInt32()

                If chunkLengthStored <> CType(plainLength, UInt32) Then
                    Throw New InvalidDataException($"Chunk {chunkIndex} besitzt eine ungültige Länge.")
                End If

                ' SkipExactly seeks when the stream allows it and otherwise reads and discards the
                ' bytes.
                SkipExactly(sourceStream, CType(chunkLengthStored, Long))
                SkipExactly(sourceStream, TAG_LEN)

                processedPlain += CType(chunkLengthStored, ULong)
            Next
        End Using

        If processedPlain <> header.ContentLength Then
            Throw New InvalidDataException("Content-Struktur besitzt eine ungültige Länge.")
        End If
    End Sub

    ''' <summary>
    ''' Copies the chunk framing from source to destination unchanged, checking each stored length
    ''' against the header. RewrapEnvelopeFromStream uses it after writing the new prefix.
    ''' </summary>
    Private Sub CopyEncryptedContentChunks(
        sourceStream As Stream,
        destinationStream As Stream,
        header As HeaderInfo
        )
        If header.ContentChunkCount = 0UL Then
            If header.ContentLength <> 0UL Then
                Throw New InvalidDataException("ContentChunkCount passt nicht zur ContentLength.")
            End If

            Return
        End If

        Dim processedPlain As ULong = 0UL

        Using br As New BinaryReader(sourceStream, Text.Encoding.UTF8, True),
          bw As New BinaryWriter(destinationStream, Text.Encoding.UTF8, True)

            For chunkIndex As ULong = 0UL To header.ContentChunkCount - 1UL
                Dim plainLength As Integer = GetExpectedChunkLength(header, chunkIndex, processedPlain)
                Dim chunkLengthStored As UInt32 = br.ReadUInt32()

                If chunkLengthStored <> CType(plainLength, UInt32) Then
                    Throw New InvalidDataException($"Chunk {chunkIndex} besitzt eine ungültige Länge.")
                End If

                bw.Write(chunkLengthStored)
                CopyExactly(sourceStream, destinationStream, CType(chunkLengthStored, Long))

                Dim tag() As Byte = br.ReadBytes(TAG_LEN)
                Try
                    If tag.Length <> TAG_LEN Then
                        Throw New InvalidDataException($"Chunk {chunkIndex}: GCM-Tag fehlt oder ist zu kurz.")
                    End If

                    bw.Write(tag)
                Finally
                    SecureZero(tag)
                End Try

                processedPlain += CType(chunkLengthStored, ULong)
            Next
        End Using

        If processedPlain <> header.ContentLength Then
            Throw New InvalidDataException("Content-Struktur besitzt eine ungültige Länge.")
        End If
    End Sub

    ''' <summary>
    ''' The AAD is the content AAD, then chunkIndex as 8 bytes, then plainLength as 4 bytes, all
    ''' little-endian.
    ''' </summary>
    Private Function BuildChunkAad(header As HeaderInfo, chunkIndex As ULong, plainLength As UInt32) As Byte()
        Dim contentAad() As Byte = SerializeContentAad(header)

        Try
            Using aadStream As New MemoryStream()
                Using aadWriter As New BinaryWriter(aadStream, Text.Encoding.UTF8, True)
                    aadWriter.Write(contentAad)
                    aadWriter.Write(chunkIndex)
                    aadWriter.Write(plainLength)
                End Using

                Return aadStream.ToArray()
            End Using
        Finally
            SecureZero(contentAad)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first 16 bytes of HMAC-SHA256 over the serialized header body.
    ''' </summary>
    Private Function ComputeHeaderTag(header As HeaderInfo, keyHeader() As Byte) As Byte()
        Dim headerBodyPlain() As Byte = SerializeHeaderBody(header)

        Try
            Using headerHmac As New HMACSHA256(keyHeader)
                Dim fullTag() As Byte = headerHmac.ComputeHash(headerBodyPlain)
                Try
                    Dim shortTag(TAG_LEN - 1) As Byte
                    Buffer.BlockCopy(fullTag, 0, shortTag, 0, TAG_LEN)
                    Return shortTag
                Finally
                    SecureZero(fullTag)
                End Try
            End Using
        Finally
            SecureZero(headerBodyPlain)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the truncated HMAC and compares it in constant time. A mismatch throws
    ''' CryptographicException, which the decrypt path reports like a wrong key.
    ''' </summary>
    Private Sub VerifyHeaderTag(header As HeaderInfo, keyHeader() As Byte)
        Dim headerBodyPlain() As Byte = SerializeHeaderBody(header)
        Dim calculatedHeaderTag() As Byte = Nothing

        Try
            Using headerHmac As New HMACSHA256(keyHeader)
                Dim fullTag() As Byte = headerHmac.ComputeHash(headerBodyPlain)
                Try
                    calculatedHeaderTag = New Byte(TAG_LEN - 1) {}
                    Buffer.BlockCopy(fullTag, 0, calculatedHeaderTag, 0, TAG_LEN)
                Finally
                    SecureZero(fullTag)
                End Try
            End Using

            If Not ConstantTimeEquals(calculatedHeaderTag, header.HeaderTag) Then
                Throw New CryptographicException("Header-Authentifizierung fehlgeschlagen.")
            End If
        Finally
            SecureZero(headerBodyPlain)
            SecureZero(calculatedHeaderTag)
        End Try
    End Sub

    ''' <summary>
    ''' A wrong key, or a changed wrap nonce, wrapped DEK or wrap tag, makes Decrypt throw
    ''' CryptographicException.
    ''' </summary>
    Private Function UnwrapDek(header As HeaderInfo, kek() As Byte) As Byte()
        Dim dek(DEK_LEN - 1) As Byte

        Using unwrapAes As New AesGcm(kek, TAG_LEN)
            unwrapAes.Decrypt(header.WrapNonce, header.WrappedDek, header.WrappedDekTag, dek, Nothing)
        End Using

        Return dek
    End Function

    ''' <summary>
    ''' Sets or clears all KDF fields together so RawKey headers carry none of them. Validation runs
    ''' immediately, so bad kdfInfo fails before anything is written.
    ''' </summary>
    Private Sub ApplyKdfInfoToHeader(header As HeaderInfo, kdfInfo As KdfHeaderInfo)
        If kdfInfo Is Nothing Then
            header.KeyMode = KeySourceMode.RawKey
            header.KdfName = Nothing
            header.KdfMemoryKiB = 0
            header.KdfIterations = 0
            header.KdfParallelism = 0
            header.KdfSalt = Array.Empty(Of Byte)()
        Else
            header.KeyMode = KeySourceMode.DirectPasswordArgon2id
            header.KdfName = kdfInfo.KdfName
            header.KdfMemoryKiB = kdfInfo.MemoryKiB
            header.KdfIterations = kdfInfo.Iterations
            header.KdfParallelism = kdfInfo.Parallelism
            header.KdfSalt = If(kdfInfo.Salt Is Nothing,
                            Array.Empty(Of Byte)(),
                            CType(kdfInfo.Salt.Clone(), Byte()))
        End If

        ValidateHeaderBasics(header)
    End Sub

    ''' <summary>
    ''' The metadata AAD holds magic, version, type flag, entry id, metadata flag, metadata nonce
    ''' and length. It leaves out the key-mode, KDF and wrap fields, which is why rewrapping keeps
    ''' the metadata tag valid.
    ''' </summary>
    Private Function SerializeMetadataAad(header As HeaderInfo) As Byte()
        Using ms As New MemoryStream(),
          bw As New BinaryWriter(ms, Text.Encoding.UTF8, True)

            bw.Write(Text.Encoding.ASCII.GetBytes(MAGIC))
            bw.Write(VERSION)
            bw.Write(CByte(header.TypeFlag))
            bw.Write(header.EntryId)
            bw.Write(CByte(If(header.HasEncryptedMetadata, 1, 0)))

            bw.Write(header.MetadataNonce)
            bw.Write(header.MetadataLength)

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The content AAD holds the same prefix, then the metadata nonce, length and tag when present,
    ''' then content nonce, length, chunk size and count. Including the metadata tag ties the
    ''' content to this exact metadata ciphertext.
    ''' </summary>
    Private Function SerializeContentAad(header As HeaderInfo) As Byte()
        Using ms As New MemoryStream(),
          bw As New BinaryWriter(ms, Text.Encoding.UTF8, True)

            bw.Write(Text.Encoding.ASCII.GetBytes(MAGIC))
            bw.Write(VERSION)
            bw.Write(CByte(header.TypeFlag))
            bw.Write(header.EntryId)
            bw.Write(CByte(If(header.HasEncryptedMetadata, 1, 0)))

            If header.HasEncryptedMetadata Then
                bw.Write(header.MetadataNonce)
                bw.Write(header.MetadataLength)
                bw.Write(header.MetadataTag)
            End If

            bw.Write(header.ContentNonce)
            bw.Write(header.ContentLength)
            bw.Write(header.ContentChunkSize)
            bw.Write(header.ContentChunkCount)

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The field order is the wire format and must match ReadHeaderBody: magic, version, type,
    ''' entry id, key mode, the KDF block for Argon2id only, wrap algo, wrap nonce, UInt16 DEK
    ''' length, wrapped DEK, wrap tag, metadata flag and block, then content nonce, length, chunk
    ''' size and count.
    ''' </summary>
    Private Function SerializeHeaderBody(header As HeaderInfo) As Byte()
        If header Is Nothing Then
            Throw New ArgumentNullException(NameOf(header))
        End If

        ' Validating here stops a malformed header from being tagged or written.
        ValidateHeaderBasics(header)

        Using ms As New MemoryStream(),
        bw As New BinaryWriter(ms, Text.Encoding.UTF8, True)

            bw.Write(Text.Encoding.ASCII.GetBytes(MAGIC))
            bw.Write(VERSION)
            bw.Write(CByte(header.TypeFlag))
            bw.Write(header.EntryId)
            bw.Write(CByte(header.KeyMode))

            If header.KeyMode = KeySourceMode.DirectPasswordArgon2id Then
                WriteNullableString(bw, header.KdfName)
                bw.Write(header.KdfMemoryKiB)
                bw.Write(header.KdfIterations)
                bw.Write(header.KdfParallelism)

                If header.KdfSalt Is Nothing Then
                    bw.Write(CUInt(0))
                Else
                    bw.Write(CUInt(header.KdfSalt.Length))
                    bw.Write(header.KdfSalt)
                End If
            End If

            bw.Write(header.WrapAlgo)
            bw.Write(header.WrapNonce)
            bw.Write(CUShort(header.WrappedDek.Length))
            bw.Write(header.WrappedDek)
            bw.Write(header.WrappedDekTag)

            bw.Write(CByte(If(header.HasEncryptedMetadata, 1, 0)))
            If header.HasEncryptedMetadata Then
                bw.Write(header.MetadataNonce)
                bw.Write(header.MetadataLength)
                bw.Write(header.MetadataTag)
            End If

            bw.Write(header.ContentNonce)
            bw.Write(header.ContentLength)
            bw.Write(header.ContentChunkSize)
            bw.Write(header.ContentChunkCount)

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Parses fields in SerializeHeaderBody's order. Short array reads throw InvalidDataException,
    ''' while single fixed-size values that run out throw EndOfStreamException from BinaryReader.
    ''' </summary>
    Private Function ReadHeaderBody(br As BinaryReader) As HeaderInfo
        Dim magicBytes = br.ReadBytes(4)

        If magicBytes.Length <> 4 Then
            Throw New InvalidDataException("Magic unvollständig.")
        End If

        If Text.Encoding.ASCII.GetString(magicBytes) <> MAGIC Then
            Throw New InvalidDataException("Ungültiges Magic.")
        End If

        Dim versionByte As Byte = br.ReadByte()
        If versionByte <> VERSION Then
            Throw New InvalidDataException("Nicht unterstützte Version.")
        End If

        Dim typeFlagRaw As Byte = br.ReadByte()
        Dim entryId = br.ReadBytes(ENTRY_ID_LEN)
        If entryId.Length <> ENTRY_ID_LEN Then
            Throw New InvalidDataException("EntryId unvollständig.")
        End If

        Dim keyMode As KeySourceMode = CType(br.ReadByte(), KeySourceMode)
        Dim kdfName As String = Nothing
        Dim kdfMemoryKiB As Integer = 0
        Dim kdfIterations As Integer = 0
        Dim kdfParallelism As Integer = 0
        Dim kdfSalt() As Byte = Array.Empty(Of Byte)()

        If keyMode = KeySourceMode.DirectPasswordArgon2id Then
            kdfName = ReadNullableString(br)
            kdfMemoryKiB = br.ReadInt32()
            kdfIterations = br.ReadInt32()
            kdfParallelism = br.ReadInt32()

            Dim saltLen As UInt32 = br.ReadUInt32()
            ' The salt length read from the file is capped at 1024 bytes before any allocation;
            ' ValidateHeaderBasics separately requires at least 16.
            If saltLen > 1024UI Then
                Throw New InvalidDataException("KDF-Salt zu lang.")
            End If

            kdfSalt = br.ReadBytes(CInt(saltLen))
            If kdfSalt.Length <> CInt(saltLen) Then
                Throw New InvalidDataException("KDF-Salt unvollständig.")
            End If
        End If

        Dim wrapAlgo As Byte = br.ReadByte()
        Dim wrapNonce = br.ReadBytes(NONCE_LEN)
        If wrapNonce.Length <> NONCE_LEN Then
            Throw New InvalidDataException("Wrap-Nonce unvollständig.")
        End If

        ' The length is stored in the file, but ValidateHeaderBasics accepts only 32.
        Dim wrappedDekLen As UInt16 = br.ReadUInt16()
        Dim wrappedDekCipher = br.ReadBytes(CInt(wrappedDekLen))
        If wrappedDekCipher.Length <> CInt(wrappedDekLen) Then
            Throw New InvalidDataException("Wrapped DEK unvollständig.")
        End If

        Dim wrappedDekTag = br.ReadBytes(TAG_LEN)
        If wrappedDekTag.Length <> TAG_LEN Then
            Throw New InvalidDataException("Wrapped-DEK-Tag unvollständig.")
        End If

        ' Any byte other than 1 counts as no metadata.
        Dim hasMeta As Boolean = br.ReadByte() = 1

        Dim metaNonce() As Byte = Array.Empty(Of Byte)()
        Dim metaLength As UInt32 = 0UI
        Dim metaTag() As Byte = Array.Empty(Of Byte)()

        If hasMeta Then
            metaNonce = br.ReadBytes(NONCE_LEN)
            If metaNonce.Length <> NONCE_LEN Then
                Throw New InvalidDataException("Metadata-Nonce unvollständig.")
            End If

            metaLength = br.ReadUInt32()
            metaTag = br.ReadBytes(TAG_LEN)
            If metaTag.Length <> TAG_LEN Then
                Throw New InvalidDataException("Metadata-Tag unvollständig.")
            End If
        End If

        Dim contentNonce = br.ReadBytes(NONCE_LEN)
        If contentNonce.Length <> NONCE_LEN Then
            Throw New InvalidDataException("Content-Nonce unvollständig.")
        End If

        Dim contentLength As UInt64 = br.ReadUInt64()
        Dim contentChunkSize As UInt32 = br.ReadUInt32()
        Dim contentChunkCount As UInt64 = br.ReadUInt64()

        Dim header As New HeaderInfo With {
            .TypeFlag = CType(typeFlagRaw, TypeFlags),
            .EntryId = entryId,
            .KeyMode = keyMode,
            .KdfName = kdfName,
            .KdfMemoryKiB = kdfMemoryKiB,
            .KdfIterations = kdfIterations,
            .KdfParallelism = kdfParallelism,
            .KdfSalt = kdfSalt,
            .WrapAlgo = wrapAlgo,
            .WrapNonce = wrapNonce,
            .WrappedDek = wrappedDekCipher,
            .WrappedDekTag = wrappedDekTag,
            .HasEncryptedMetadata = hasMeta,
            .MetadataNonce = metaNonce,
            .MetadataLength = metaLength,
            .MetadataTag = metaTag,
            .ContentNonce = contentNonce,
            .ContentLength = contentLength,
            .ContentChunkSize = contentChunkSize,
            .ContentChunkCount = contentChunkCount,
            .ContentTag = Array.Empty(Of Byte)()
        }

        ' Structural checks run before any key is used, so bad fields show up as
        ' InvalidDataException.
        ValidateHeaderBasics(header)
        Return header
    End Function

    ''' <summary>
    ''' Checks field lengths and cross-field rules for both reading and writing. TypeFlag is not
    ''' checked here.
    ''' </summary>
    Private Sub ValidateHeaderBasics(header As HeaderInfo)
        If header Is Nothing Then
            Throw New ArgumentNullException(NameOf(header))
        End If

        If header.EntryId Is Nothing OrElse header.EntryId.Length <> ENTRY_ID_LEN Then
            Throw New InvalidDataException("EntryId ungültig.")
        End If

        If header.KeyMode <> KeySourceMode.RawKey AndAlso
           header.KeyMode <> KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Unbekannter Key-Modus.")
        End If

        ' Argon2id headers need the name Argon2id in any letter case, positive memory, iteration
        ' and parallelism values, and a salt of at least 16 bytes.
        If header.KeyMode = KeySourceMode.DirectPasswordArgon2id Then
            If Not String.Equals(header.KdfName, "Argon2id", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Unbekannter KDF.")
            End If

            If header.KdfMemoryKiB <= 0 Then
                Throw New InvalidDataException("KDF Memory ungültig.")
            End If

            If header.KdfIterations <= 0 Then
                Throw New InvalidDataException("KDF Iterations ungültig.")
            End If

            If header.KdfParallelism <= 0 Then
                Throw New InvalidDataException("KDF Parallelism ungültig.")
            End If

            If header.KdfSalt Is Nothing OrElse header.KdfSalt.Length < 16 Then
                Throw New InvalidDataException("KDF Salt ungültig.")
            End If
        Else
            ' RawKey headers must carry no KDF data at all.
            If Not String.IsNullOrWhiteSpace(header.KdfName) Then
                Throw New InvalidDataException("KDF Name unerwartet.")
            End If

            If header.KdfMemoryKiB <> 0 Then
                Throw New InvalidDataException("KDF Memory unerwartet.")
            End If

            If header.KdfIterations <> 0 Then
                Throw New InvalidDataException("KDF Iterations unerwartet.")
            End If

            If header.KdfParallelism <> 0 Then
                Throw New InvalidDataException("KDF Parallelism unerwartet.")
            End If

            If header.KdfSalt IsNot Nothing AndAlso header.KdfSalt.Length <> 0 Then
                Throw New InvalidDataException("KDF Salt unerwartet.")
            End If
        End If

        If header.WrapAlgo <> WRAP_ALGO_AES_GCM Then
            Throw New InvalidDataException("Unbekannter Wrapping-Algorithmus.")
        End If

        If header.WrapNonce Is Nothing OrElse header.WrapNonce.Length <> NONCE_LEN Then
            Throw New InvalidDataException("Wrap-Nonce ungültig.")
        End If

        If header.WrappedDek Is Nothing OrElse header.WrappedDek.Length <> DEK_LEN Then
            Throw New InvalidDataException("Wrapped DEK ungültig.")
        End If

        If header.WrappedDekTag Is Nothing OrElse header.WrappedDekTag.Length <> TAG_LEN Then
            Throw New InvalidDataException("Wrapped-DEK-Tag ungültig.")
        End If

        If header.HasEncryptedMetadata Then
            If header.MetadataNonce Is Nothing OrElse header.MetadataNonce.Length <> NONCE_LEN Then
                Throw New InvalidDataException("Metadata-Nonce ungültig.")
            End If

            If header.MetadataTag Is Nothing OrElse header.MetadataTag.Length <> TAG_LEN Then
                Throw New InvalidDataException("Metadata-Tag ungültig.")
            End If
        Else
            If header.MetadataLength <> 0UI Then
                Throw New InvalidDataException("MetadataLength ungültig.")
            End If

            If header.MetadataNonce IsNot Nothing AndAlso header.MetadataNonce.Length <> 0 Then
                Throw New InvalidDataException("MetadataNonce ungültig.")
            End If

            If header.MetadataTag IsNot Nothing AndAlso header.MetadataTag.Length <> 0 Then
                Throw New InvalidDataException("MetadataTag ungültig.")
            End If
        End If

        If header.ContentNonce Is Nothing OrElse header.ContentNonce.Length <> NONCE_LEN Then
            Throw New InvalidDataException("Content-Nonce ungültig.")
        End If

        If header.ContentChunkSize <> CType(CONTENT_CHUNK_SIZE, UInt32) Then
            Throw New InvalidDataException("Nicht unterstützte Content-Chunk-Größe.")
        End If

        ' ContentChunkCount duplicates information from ContentLength and must agree with it
        ' exactly.
        Dim expectedChunkCount As ULong = CalculateChunkCount(header.ContentLength, header.ContentChunkSize)
        If header.ContentChunkCount <> expectedChunkCount Then
            Throw New InvalidDataException("ContentChunkCount passt nicht zur ContentLength.")
        End If

        ' The chunk count must fit in 32 bits, which caps content at 4,294,967,295 chunks of 4
        ' MiB.
        If header.ContentChunkCount > UInteger.MaxValue Then
            Throw New InvalidDataException("Content umfasst zu viele AES-GCM-Chunks.")
        End If

        ' A Nothing ContentTag is replaced with an empty array here, so this check also fills the
        ' property.
        If header.ContentTag Is Nothing Then
            header.ContentTag = Array.Empty(Of Byte)()
        ElseIf header.ContentTag.Length <> 0 Then
            Throw New InvalidDataException("Globaler ContentTag ist im aktuellen Format nicht zulässig.")
        End If

        ' An empty or missing HeaderTag is allowed because the header is validated before its tag
        ' is computed.
        If header.HeaderTag IsNot Nothing AndAlso
           header.HeaderTag.Length > 0 AndAlso
           header.HeaderTag.Length <> TAG_LEN Then
            Throw New InvalidDataException("Header-Tag ungültig.")
        End If
    End Sub

    ''' <summary>
    ''' The layout is the version byte, FileName, RelativePath and SourceHint, then a presence byte
    ''' followed by an Int64 for each tick value and an Int32 for Attributes, then BatchId,
    ''' ArchiveId and ArchiveName.
    ''' </summary>
    Private Function SerializeMetadata(metadata As EntryMetadata) As Byte()
        If metadata Is Nothing Then
            Return Array.Empty(Of Byte)()
        End If

        Using ms As New MemoryStream(),
          bw As New BinaryWriter(ms, Text.Encoding.UTF8, True)

            bw.Write(METADATA_FORMAT_VERSION)

            WriteNullableString(bw, metadata.FileName)
            WriteNullableString(bw, metadata.RelativePath)
            WriteNullableString(bw, metadata.SourceHint)

            bw.Write(CByte(If(metadata.CreatedUtcTicks.HasValue, 1, 0)))
            If metadata.CreatedUtcTicks.HasValue Then
                bw.Write(metadata.CreatedUtcTicks.Value)
            End If

            bw.Write(CByte(If(metadata.ModifiedUtcTicks.HasValue, 1, 0)))
            If metadata.ModifiedUtcTicks.HasValue Then
                bw.Write(metadata.ModifiedUtcTicks.Value)
            End If

            bw.Write(CByte(If(metadata.Attributes.HasValue, 1, 0)))
            If metadata.Attributes.HasValue Then
                bw.Write(metadata.Attributes.Value)
            End If

            WriteNullableString(bw, metadata.BatchId)
            WriteNullableString(bw, metadata.ArchiveId)
            WriteNullableString(bw, metadata.ArchiveName)

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Reads back SerializeMetadata's layout. A presence byte of 1 means a value follows and any
    ''' other byte means none. For example, the ten bytes 03 followed by nine 00 decode to an
    ''' EntryMetadata with every field Nothing.
    ''' </summary>
    Private Function DeserializeMetadata(data() As Byte) As EntryMetadata
        If data Is Nothing OrElse data.Length = 0 Then
            Return New EntryMetadata()
        End If

        Using ms As New MemoryStream(data, False),
          br As New BinaryReader(ms, Text.Encoding.UTF8, True)

            Dim formatVersion As Byte = br.ReadByte()
            If formatVersion <> METADATA_FORMAT_VERSION Then
                Throw New InvalidDataException("Nicht unterstützte Metadaten-Version.")
            End If

            Dim metadata As New EntryMetadata With {
                .FileName = ReadNullableString(br),
                .RelativePath = ReadNullableString(br),
                .SourceHint = ReadNullableString(br)
            }

            If br.ReadByte() = 1 Then
                metadata.CreatedUtcTicks = br.ReadInt64()
            End If

            If br.ReadByte() = 1 Then
                metadata.ModifiedUtcTicks = br.ReadInt64()
            End If

            If br.ReadByte() = 1 Then
                metadata.Attributes = br.ReadInt32()
            End If

            metadata.BatchId = ReadNullableString(br)
            metadata.ArchiveId = ReadNullableString(br)
            metadata.ArchiveName = ReadNullableString(br)

            ' Trailing bytes are rejected even though the GCM tag already verified.
            If ms.Position <> ms.Length Then
                Throw New InvalidDataException("Unerwartete Zusatzdaten in Metadaten.")
            End If

            Return metadata
        End Using
    End Function

    ''' <summary>
    ''' Writes one presence byte, then the UTF-8 byte length as UInt32, then the bytes. Empty
    ''' strings count as absent, so "" is read back as Nothing.
    ''' </summary>
    Private Sub WriteNullableString(bw As BinaryWriter, value As String)
        Dim hasValue As Boolean = Not String.IsNullOrEmpty(value)
        bw.Write(CByte(If(hasValue, 1, 0)))

        If Not hasValue Then
            Return
        End If

        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(value)

        Try
            bw.Write(CUInt(bytes.Length))
            bw.Write(bytes)
        Finally
            SecureZero(bytes)
        End Try
    End Sub

    Private Function ReadNullableString(br As BinaryReader) As String
        Dim hasValue As Boolean = br.ReadByte() = 1
        If Not hasValue Then
            Return Nothing
        End If

        ' The length is read as UInt32, and values above Integer.MaxValue are refused because they
        ' cannot be passed to ReadBytes.
        Dim byteLength As UInt32 = br.ReadUInt32()
        If byteLength > Integer.MaxValue Then
            Throw New InvalidDataException("String zu lang.")
        End If

        Dim bytes() As Byte = br.ReadBytes(CInt(byteLength))
        If bytes.Length <> CInt(byteLength) Then
            Throw New InvalidDataException("String unvollständig.")
        End If

        Try
            Return Text.Encoding.UTF8.GetString(bytes)
        Finally
            SecureZero(bytes)
        End Try
    End Function

    ''' <summary>
    ''' Reduces a stored name to a single leaf and replaces each invalid file-name character with
    ''' '_'. A blank result becomes restored_file.
    ''' </summary>
    Private Function MakeSafeLeafFileName(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then
            Return "restored_file"
        End If

        Dim safeName As String = Path.GetFileName(fileName.Trim())
        For Each invalidChar In Path.GetInvalidFileNameChars()
            safeName = safeName.Replace(invalidChar, "_"c)
        Next

        If String.IsNullOrWhiteSpace(safeName) Then
            safeName = "restored_file"
        End If

        Return safeName
    End Function

    ''' <summary>
    ''' Loops because Stream.Read may return fewer bytes than asked. A zero return before count
    ''' bytes means the data ended early.
    ''' </summary>
    Private Sub ReadExactly(stream As Stream, buffer() As Byte, offset As Integer, count As Integer)
        Dim totalRead As Integer = 0

        While totalRead < count
            Dim readNow As Integer = stream.Read(buffer, offset + totalRead, count - totalRead)

            If readNow <= 0 Then
                Throw New InvalidDataException("Datenblock ist unvollständig.")
            End If

            totalRead += readNow
        End While
    End Sub

    ''' <summary>
    ''' Seekable streams are bounds-checked and then seeked; other streams are read into a 1 MiB
    ''' buffer and discarded.
    ''' </summary>
    Private Sub SkipExactly(stream As Stream, byteCount As Long)
        If byteCount < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(byteCount))
        End If

        If byteCount = 0 Then
            Return
        End If

        If stream.CanSeek Then
            If stream.Length - stream.Position < byteCount Then
                Throw New InvalidDataException("Datenblock ist unvollständig.")
            End If

            stream.Seek(byteCount, SeekOrigin.Current)
            Return
        End If

        Dim buffer(COPY_BUFFER_SIZE - 1) As Byte

        Try
            Dim remaining As Long = byteCount

            While remaining > 0
                Dim readNow As Integer = CInt(Math.Min(CLng(buffer.Length), remaining))
                ReadExactly(stream, buffer, 0, readNow)
                remaining -= readNow
            End While
        Finally
            SecureZero(buffer)
        End Try
    End Sub

    ''' <summary>
    ''' Copies in steps of up to 1 MiB. If the source ends early it throws InvalidDataException,
    ''' after the earlier steps have already been written.
    ''' </summary>
    Private Sub CopyExactly(sourceStream As Stream, destinationStream As Stream, byteCount As Long)
        If byteCount < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(byteCount))
        End If

        Dim buffer(COPY_BUFFER_SIZE - 1) As Byte

        Try
            Dim remaining As Long = byteCount

            While remaining > 0
                Dim readNow As Integer = CInt(Math.Min(CLng(buffer.Length), remaining))
                ReadExactly(sourceStream, buffer, 0, readNow)
                destinationStream.Write(buffer, 0, readNow)
                remaining -= readNow
            End While
        Finally
            SecureZero(buffer)
        End Try
    End Sub

    ''' <summary>
    ''' HKDF extract computes PRK = HMAC-SHA256(salt, ikm). A null or empty salt falls back to the
    ''' module's 32-byte salt array.
    ''' </summary>
    Private Function HkdfExtractSha256(salt() As Byte, ikm() As Byte) As Byte()
        If salt Is Nothing OrElse salt.Length = 0 Then
            salt = HKDF_SALT_ZERO
        End If

        Using hmac As New HMACSHA256(salt)
            Return hmac.ComputeHash(ikm)
        End Using
    End Function

    ''' <summary>
    ''' HKDF expand computes T(i) = HMAC(prk, T(i-1) || info || i) and concatenates the results, cut
    ''' to outLen. For 32 bytes one round is enough: T(1) = HMAC(prk, info || 0x01).
    ''' </summary>
    Private Function HkdfExpandSha256(prk() As Byte, info() As Byte, outLen As Integer) As Byte()
        Dim okm() As Byte = New Byte(outLen - 1) {}
        Dim t() As Byte = Array.Empty(Of Byte)()
        Dim written As Integer = 0
        Dim counter As Byte = 1

        Using hmac As New HMACSHA256(prk)
            While written < outLen
                Dim toHash() As Byte = ConcatBytes(t, info, New Byte() {counter})

                Try
                    Dim nextT() As Byte = hmac.ComputeHash(toHash)
                    SecureZero(t)
                    t = nextT
                Finally
                    SecureZero(toHash)
                End Try

                Dim part As Integer = Math.Min(t.Length, outLen - written)
                Buffer.BlockCopy(t, 0, okm, written, part)
                written += part
                counter = CByte(counter + 1)
            End While
        End Using

        SecureZero(t)
        Return okm
    End Function

    ''' <summary>
    ''' Null parts are skipped, and input that adds up to zero bytes returns Array.Empty.
    ''' </summary>
    Public Function ConcatBytes(ParamArray parts As Byte()()) As Byte()
        Dim total As Integer = 0

        For Each part In parts
            If part IsNot Nothing Then
                total += part.Length
            End If
        Next

        If total = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Dim result() As Byte = New Byte(total - 1) {}
        Dim offset As Integer = 0

        For Each part In parts
            If part IsNot Nothing AndAlso part.Length > 0 Then
                Buffer.BlockCopy(part, 0, result, offset, part.Length)
                offset += part.Length
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Unequal lengths return False at once; only contents of equal length are compared in constant
    ''' time.
    ''' </summary>
    Public Function ConstantTimeEquals(a() As Byte, b() As Byte) As Boolean
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then
            Return False
        End If

        Return CryptographicOperations.FixedTimeEquals(a, b)
    End Function

    Public Function RandomBytes(length As Integer) As Byte()
        If length < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(length))
        End If

        If length = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Dim buffer() As Byte = New Byte(length - 1) {}
        RandomNumberGenerator.Fill(buffer)
        Return buffer
    End Function

    ''' <summary>
    ''' Clears the array in place; the Array.Clear fallback runs only if ZeroMemory throws.
    ''' </summary>
    Public Sub SecureZero(ByRef buffer() As Byte)
        If buffer Is Nothing Then
            Return
        End If

        Try
            CryptographicOperations.ZeroMemory(buffer)
        Catch
            Array.Clear(buffer, 0, buffer.Length)
        End Try
    End Sub

End Module
End Namespace
