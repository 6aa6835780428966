' Reads password-protected HCF files or HCA archives entry by entry, authenticating each entry's
' header and metadata, and collects the results for display. FileInformationReader.Read wraps a
' one-shot FileInformationReadSession. The session holds its own copy of the password and a small
' cache of derived keys, so archive entries that share KDF parameters and salt skip repeated key
' derivation. ReadWithSession walks the stream, tries a cached key before deriving one, remembers
' keys that validate and zeroes each per-entry key. BuildDisplayRows turns a successful entry into
' labeled rows, and a session throws once it has been disposed.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports WPFLernenUI.Heimdall.Core

''' <summary>
''' One result per entry read. Status stays "Nicht lesbar" unless validation succeeds, and Header
''' and Metadata are set only on success.
''' </summary>
Public NotInheritable Class FileInformationEntry
    Public Property Index As Integer
    Public Property DisplayName As String
    Public Property Status As String
    Public Property Message As String
    Public Property IsSuccess As Boolean
    Public Property Header As HeimdallCrypto.HeaderInfo
    Public Property Metadata As HeimdallCrypto.EntryMetadata
End Class

''' <summary>
''' Entries are in stream order. StoppedEarly is set when a failed archive entry could not be
''' skipped, so later entries were never examined.
''' </summary>
Public NotInheritable Class FileInformationResult
    Public ReadOnly Property Entries As New List(Of FileInformationEntry)
    Public Property StoppedEarly As Boolean
End Class

Public NotInheritable Class FileInformationRow
    Public Property Label As String
    Public Property Value As String
End Class

''' <summary>
''' Owns the password copy and derived-key cache for one or more reads. Every member except Dispose
''' throws ObjectDisposedException after disposal.
''' </summary>
Public NotInheritable Class FileInformationReadSession
    Implements IDisposable

    ''' <summary>
    ''' Insertion-ordered cap. Updating an existing entry in place does not move it, so eviction is
    ''' first-in, first-out.
    ''' </summary>
    Private Const MaxCacheEntries As Integer = 10

    Private _passwordBytes As Byte()
    Private _disposed As Boolean
    Private ReadOnly _cache As New List(Of CachedKey)

    Public Sub New(passwordBytes As Byte())
        If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then Throw New ArgumentException("Passwort fehlt.")
        ' Cloned so the caller may zero its own array at once. The session's copy is zeroed in
        ' Dispose.
        _passwordBytes = CType(passwordBytes.Clone(), Byte())
    End Sub

    Public Function Read(sourcePath As String, cancellation As CancellationToken, Optional progress As IProgress(Of Integer) = Nothing) As FileInformationResult
        CheckDisposed()
        Return FileInformationReader.ReadWithSession(sourcePath, Me, cancellation, progress)
    End Function

    ''' <summary>
    ''' Returns a clone, so the caller can zero its copy without destroying the cached key. Returns
    ''' Nothing on a cache miss.
    ''' </summary>
    Friend Function GetCachedKey(header As HeimdallCrypto.HeaderInfo) As Byte()
        CheckDisposed()
        Dim entry = _cache.FirstOrDefault(Function(candidate) candidate.Matches(header))
        Return If(entry Is Nothing, Nothing, CType(entry.Key.Clone(), Byte()))
    End Function

    ''' <summary>
    ''' Runs the full derivation with the header's salt and cost parameters on every call. Caching
    ''' happens only when the caller passes a validated key to RememberKey.
    ''' </summary>
    Friend Function DeriveKey(header As HeimdallCrypto.HeaderInfo) As Byte()
        CheckDisposed()
        Return KeyDerivationService.DeriveKey(_passwordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
    End Function

    Friend Sub RememberKey(header As HeimdallCrypto.HeaderInfo, key As Byte(), metadata As HeimdallCrypto.EntryMetadata)
        CheckDisposed()
        ' Only 32-byte keys are cached. Anything else is ignored silently.
        If key Is Nothing OrElse key.Length <> 32 Then Exit Sub
        Dim batchId = If(metadata Is Nothing, Nothing, metadata.BatchId)
        Dim existing = _cache.FirstOrDefault(Function(entry) entry.Matches(header))
        If existing IsNot Nothing Then
            ' A matching entry whose key differs is overwritten after zeroing the old bytes. The
            ' constant-time comparison keeps timing independent of where the keys differ.
            If Not HeimdallCrypto.ConstantTimeEquals(existing.Key, key) Then
                HeimdallCrypto.SecureZero(existing.Key)
                existing.Key = CType(key.Clone(), Byte())
            End If
            ' A blank BatchId never clears one that is already stored.
            If Not String.IsNullOrWhiteSpace(batchId) Then existing.BatchId = batchId
            Exit Sub
        End If
        ' Salt and key are cloned, so later zeroing of the caller's arrays leaves the cache
        ' intact.
        _cache.Add(New CachedKey() With {
            .KdfName = header.KdfName,
            .MemoryKiB = header.KdfMemoryKiB,
            .Iterations = header.KdfIterations,
            .Parallelism = header.KdfParallelism,
            .Salt = CType(header.KdfSalt.Clone(), Byte()),
            .Key = CType(key.Clone(), Byte()),
            .BatchId = batchId
        })
        ' Example: adding an 11th entry gives Count 11, which is more than 10, so the oldest entry
        ' at index 0 is zeroed and removed.
        While _cache.Count > MaxCacheEntries
            HeimdallCrypto.SecureZero(_cache(0).Key)
            HeimdallCrypto.SecureZero(_cache(0).Salt)
            _cache.RemoveAt(0)
        End While
    End Sub

    Private Sub CheckDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(FileInformationReadSession))
    End Sub

    ''' <summary>
    ''' Calling this twice is harmless. Cached keys, salts and the password are zeroed before the
    ''' references are dropped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        For Each entry In _cache
            HeimdallCrypto.SecureZero(entry.Key)
            HeimdallCrypto.SecureZero(entry.Salt)
        Next
        _cache.Clear()
        HeimdallCrypto.SecureZero(_passwordBytes)
        _passwordBytes = Nothing
        _disposed = True
    End Sub

    Private NotInheritable Class CachedKey
        Public KdfName As String
        Public MemoryKiB As Integer
        Public Iterations As Integer
        Public Parallelism As Integer
        Public Salt As Byte()
        Public Key As Byte()
        Public BatchId As String

        ''' <summary>
        ''' Matches on the KDF name ignoring case, the exact cost parameters and a byte-for-byte
        ''' salt comparison. The key itself is not compared.
        ''' </summary>
        Public Function Matches(header As HeimdallCrypto.HeaderInfo) As Boolean
            Return String.Equals(KdfName, header.KdfName, StringComparison.OrdinalIgnoreCase) AndAlso
                MemoryKiB = header.KdfMemoryKiB AndAlso
                Iterations = header.KdfIterations AndAlso
                Parallelism = header.KdfParallelism AndAlso
                Salt.SequenceEqual(header.KdfSalt)
        End Function
    End Class
End Class

Public NotInheritable Class FileInformationReader
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The session lives only for this call, so cached keys help only between entries of the same
    ''' archive.
    ''' </summary>
    Public Shared Function Read(sourcePath As String, passwordBytes As Byte(), cancellation As CancellationToken, Optional progress As IProgress(Of Integer) = Nothing) As FileInformationResult
        Using session As New FileInformationReadSession(passwordBytes)
            Return session.Read(sourcePath, cancellation, progress)
        End Using
    End Function

    Friend Shared Function ReadWithSession(sourcePath As String, session As FileInformationReadSession, cancellation As CancellationToken, Optional progress As IProgress(Of Integer) = Nothing) As FileInformationResult
        ' The extension alone picks the mode. ".hca" loops over several entries, ".hcf" reads one,
        ' and anything else is rejected before the file is opened.
        Dim isArchive = String.Equals(Path.GetExtension(sourcePath), ".hca", StringComparison.OrdinalIgnoreCase)
        If Not isArchive AndAlso Not String.Equals(Path.GetExtension(sourcePath), ".hcf", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Bitte eine HCF-Datei oder ein HCA-Archiv auswählen.")
        Dim result As New FileInformationResult()
        ' MinValue guarantees the first entry is always reported.
        Dim lastProgressReport As DateTime = Date.MinValue
        Using stream As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            If stream.Length = 0 Then Throw New InvalidDataException("Die gewählte Datei ist leer.")
            While stream.Position < stream.Length
                cancellation.ThrowIfCancellationRequested()
                ' Kept so the stream can be rewound for a retry or a skip.
                Dim entryStart = stream.Position
                Dim entry As New FileInformationEntry() With {
                    .Index = result.Entries.Count + 1,
                    .DisplayName = If(isArchive, $"Eintrag {result.Entries.Count + 1}", Path.GetFileName(sourcePath)),
                    .Status = "Nicht lesbar"
                }
                ' Progress is reported at most once every 150 ms, so some indexes are never
                ' reported, for example entry 1 and then whichever entry starts first after 150 ms
                ' have passed.
                If (DateTime.UtcNow - lastProgressReport).TotalMilliseconds >= 150 Then
                    progress?.Report(entry.Index)
                    lastProgressReport = DateTime.UtcNow
                End If
                Dim entryKey As Byte() = Nothing
                Try
                    Dim header = HeimdallCrypto.PeekHeaderFromStream(stream)
                    ' These checks run before any key derivation, so entries with unsupported
                    ' modes or invalid parameters fail without that cost.
                    If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then Throw New InvalidDataException("Dieser Eintrag unterstützt nicht den Passwortzugang der aktuellen Datei- und Archivansichten.")
                    If Not String.Equals(header.KdfName, "Argon2id", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Nicht unterstützte Schlüsselableitung.")
                    KeyDerivationService.ValidateParameters(header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
                    ' Cache first. A miss falls through to a fresh derivation.
                    entryKey = session.GetCachedKey(header)
                    Dim usedCachedKey = entryKey IsNot Nothing
                    If Not usedCachedKey Then entryKey = session.DeriveKey(header)
                    cancellation.ThrowIfCancellationRequested()
                    Dim validationResult = HeimdallCrypto.ValidateStream(stream, entryKey, False, Not isArchive)
                    ' A cached key that fails is zeroed and the entry is validated again from
                    ' entryStart with a freshly derived key. A mismatching cache entry alone
                    ' therefore cannot make an entry fail.
                    If usedCachedKey AndAlso Not validationResult.IsSuccess Then
                        HeimdallCrypto.SecureZero(entryKey)
                        cancellation.ThrowIfCancellationRequested()
                        entryKey = session.DeriveKey(header)
                        cancellation.ThrowIfCancellationRequested()
                        stream.Position = entryStart
                        validationResult = HeimdallCrypto.ValidateStream(stream, entryKey, False, Not isArchive)
                    End If
                    If validationResult.IsSuccess Then
                        ' Only keys that passed validation reach the cache, together with the
                        ' metadata's BatchId.
                        session.RememberKey(header, entryKey, validationResult.Metadata)
                        entry.IsSuccess = True
                        entry.Header = validationResult.Header
                        entry.Metadata = validationResult.Metadata
                        ' Success without metadata is still success. The status only records that
                        ' there was nothing to show.
                        entry.Status = If(entry.Metadata Is Nothing, "Keine Metadaten", "Informationen gelesen")
                        entry.Message = If(entry.Metadata Is Nothing, "Header authentifiziert. Dieser Eintrag enthält keine gespeicherten Metadaten. Dateiinhalt nicht vollständig geprüft.", "Header und Metadaten authentifiziert. Dateiinhalt nicht vollständig geprüft.")
                        If entry.Metadata IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.Metadata.FileName) Then
                            entry.DisplayName = entry.Metadata.FileName
                        End If
                    Else
                        ' KeyOrWrapError gets a message covering both a wrong password and damage.
                        ' Other statuses pass the validator's message through.
                        entry.Message = If(validationResult.Status = HeimdallCrypto.EnvelopeValidationStatus.KeyOrWrapError, "Passwort passt nicht oder der Eintrag ist beschädigt.", validationResult.Message)
                    End If
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is CryptographicException OrElse TypeOf ex Is OverflowException
                    entry.Message = ex.Message
                Finally
                    ' Runs on success, failure and cancellation, so no derived key outlives its
                    ' entry.
                    HeimdallCrypto.SecureZero(entryKey)
                End Try
                result.Entries.Add(entry)
                cancellation.ThrowIfCancellationRequested()
                ' An HCF file holds one entry, and any bytes after it are not read.
                If Not isArchive Then Exit While
                ' After a failure the stream position is unknown, so the entry is skipped
                ' structurally from its start. On success the stream is assumed to sit at the next
                ' entry.
                If Not entry.IsSuccess Then
                    Try
                        stream.Position = entryStart
                        HeimdallCrypto.SkipEnvelopeFromStream(stream)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                        result.StoppedEarly = True
                        entry.Message &= " Weitere Einträge können wegen der beschädigten Struktur nicht sicher gefunden werden."
                        Exit While
                    End Try
                End If
                ' Guards against an endless loop if an entry consumed no bytes. It throws for the
                ' whole read rather than for the entry.
                If stream.Position <= entryStart Then Throw New InvalidDataException("Ungültige Eintragslänge.")
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty list for a missing or failed entry. Missing metadata is replaced by an
    ''' empty instance, so every metadata row shows the placeholder.
    ''' </summary>
    Public Shared Function BuildDisplayRows(entry As FileInformationEntry) As List(Of FileInformationRow)
        Dim rows As New List(Of FileInformationRow)()
        If entry Is Nothing OrElse Not entry.IsSuccess Then Return rows
        Dim metadata = If(entry.Metadata, New HeimdallCrypto.EntryMetadata())
        AddRow(rows, "Dateiname", metadata.FileName)
        AddRow(rows, "Relativer Pfad", metadata.RelativePath)
        AddRow(rows, "Herkunftshinweis", metadata.SourceHint)
        AddRow(rows, "Erstellt am (UTC)", FormatTimestamp(metadata.CreatedUtcTicks))
        AddRow(rows, "Geändert am (UTC)", FormatTimestamp(metadata.ModifiedUtcTicks))
        ' The stored number is shown as FileAttributes flag names, for example "ReadOnly, Hidden".
        AddRow(rows, "Dateiattribute", If(metadata.Attributes Is Nothing, Nothing, CType(metadata.Attributes.Value, FileAttributes).ToString()))
        AddRow(rows, "Vorgangs-ID", metadata.BatchId)
        AddRow(rows, "Archiv-ID", metadata.ArchiveId)
        AddRow(rows, "Archivname", metadata.ArchiveName)
        ' Size and entry ID rows appear only when a header was kept.
        If entry.Header IsNot Nothing Then
            AddRow(rows, "Inhaltsgröße", entry.Header.ContentLength.ToString("N0", CultureInfo.CurrentCulture) & " Bytes")
            AddRow(rows, "Eintrags-ID", If(entry.Header.EntryId Is Nothing, Nothing, Convert.ToHexString(entry.Header.EntryId)))
        End If
        Return rows
    End Function

    Private Shared Sub AddRow(rows As List(Of FileInformationRow), label As String, value As String)
        ' Null or empty values become "Nicht gesetzt". Whitespace-only values are shown unchanged.
        rows.Add(New FileInformationRow() With {.Label = label, .Value = If(String.IsNullOrEmpty(value), "Nicht gesetzt", value)})
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing value, which AddRow shows as the placeholder. Out-of-range
    ''' ticks show raw, so -1 gives "Ungültiger Zeitwert (-1)". Seven fractional digits keep full
    ''' tick precision.
    ''' </summary>
    Private Shared Function FormatTimestamp(ticks As Long?) As String
        If Not ticks.HasValue Then Return Nothing
        If ticks.Value < DateTime.MinValue.Ticks OrElse ticks.Value > DateTime.MaxValue.Ticks Then Return $"Ungültiger Zeitwert ({ticks.Value})"
        Return New DateTime(ticks.Value, DateTimeKind.Utc).ToString("dd.MM.yyyy HH:mm:ss.fffffff", CultureInfo.CurrentCulture)
    End Function
End Class
