' Checks a German passphrase wordlist file and returns every problem it finds as a German message
' in an immutable result, not as an exception. Both public entry points feed ValidateCore.
' ValidateCore reads the raw bytes and hashes them with SHA-256. It then decodes them as strict
' UTF-8, normalizes line endings and splits the text into lines. Each line is checked for length,
' for containing only the letters a to z, for duplicates and against an optional exclusion list,
' with the word count and unique count checked as well. ValidateCore returns early only when the
' remaining checks cannot run.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Prüft die freigegebene deutsche Passphrase-Wortliste deterministisch.
''' </summary>
Public NotInheritable Class HeimdallPassphraseWordlistValidator

    ''' <summary>
    ''' ValidateReleaseFile uses these constants, but ValidateStructure's optional defaults repeat
    ''' them as literals, so changing a constant does not change those defaults.
    ''' </summary>
    Public Const RequiredWordCount As Integer = 8192
    Public Const MinimumWordLength As Integer = 4
    Public Const MaximumWordLength As Integer = 18
    Public Const RelativeWordlistPath As String = "Data\Wordlists\heimdall-passphrase-de-v1.txt"

    ''' <summary>
    ''' A private constructor prevents instances, because the class has only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetDefaultWordlistPath() As String

        ' Resolved against the application base directory, so the file must be deployed under
        ' Data\Wordlists next to the build output.
        Return Path.Combine(AppContext.BaseDirectory, "Data", "Wordlists", "heimdall-passphrase-de-v1.txt")
    End Function

    ''' <summary>
    ''' The expected hash is passed as Nothing with requirement off, so the SHA-256 is computed and
    ''' reported but never compared; limits can be overridden.
    ''' </summary>
    Public Shared Function ValidateStructure(
        filePath As String,
        Optional expectedWordCount As Integer = 8192,
        Optional minimumWordLength As Integer = 4,
        Optional maximumWordLength As Integer = 18,
        Optional forbiddenWords As IEnumerable(Of String) = Nothing) As HeimdallPassphraseWordlistValidationResult

        Return ValidateCore(
            filePath,
            Nothing,
            False,
            expectedWordCount,
            minimumWordLength,
            maximumWordLength,
            forbiddenWords)
    End Function

    ''' <summary>
    ''' The limits are fixed to the class constants, and a missing or blank expected hash is itself
    ''' recorded as an error.
    ''' </summary>
    Public Shared Function ValidateReleaseFile(
        filePath As String,
        expectedSha256Hex As String,
        Optional forbiddenWords As IEnumerable(Of String) = Nothing) As HeimdallPassphraseWordlistValidationResult

        Return ValidateCore(
            filePath,
            expectedSha256Hex,
            True,
            RequiredWordCount,
            MinimumWordLength,
            MaximumWordLength,
            forbiddenWords)
    End Function

    ''' <summary>
    ''' Errors accumulate in one list, so a single run can report a hash mismatch together with
    ''' every faulty line.
    ''' </summary>
    Private Shared Function ValidateCore(filePath As String,
                                         expectedSha256Hex As String,
                                         requireExpectedSha256 As Boolean,
                                         expectedWordCount As Integer,
                                         minWordLength As Integer,
                                         maxWordLength As Integer,
                                         forbiddenWords As IEnumerable(Of String)) As HeimdallPassphraseWordlistValidationResult

        Dim errors As New List(Of String)()
        Dim words As String() = Array.Empty(Of String)()
        Dim actualSha256 As String = String.Empty

        If String.IsNullOrWhiteSpace(filePath) Then
            errors.Add("Der Pfad zur Passphrase-Wortliste fehlt.")
            ' Returns an empty word list and an empty hash; CreateResult turns a Nothing path into
            ' an empty string.
            Return CreateResult(filePath, actualSha256, words, errors)
        End If

        If expectedWordCount <= 0 Then
            errors.Add("Die erwartete Wortanzahl muss größer als null sein.")
        End If

        If minWordLength <= 0 OrElse maxWordLength < minWordLength Then
            errors.Add("Die festgelegten Wortlängen sind ungültig.")
        End If

        ' Both parameter checks run before stopping, so invalid count and length settings are
        ' reported together and the file is never touched.
        If errors.Count > 0 Then
            Return CreateResult(filePath, actualSha256, words, errors)
        End If

        If Not File.Exists(filePath) Then
            errors.Add("Die Passphrase-Wortliste wurde nicht gefunden.")
            Return CreateResult(filePath, actualSha256, words, errors)
        End If

        Dim fileBytes As Byte()
        Try
            fileBytes = File.ReadAllBytes(filePath)
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is NotSupportedException
            errors.Add("Die Passphrase-Wortliste konnte nicht gelesen werden: " & ex.Message)
            Return CreateResult(filePath, actualSha256, words, errors)
        End Try

        ' The hash covers the raw bytes, so a BOM, CRLF endings or a trailing newline all change
        ' it even though they are normalized away for the word checks. A mismatch does not stop
        ' the structural checks.
        actualSha256 = Convert.ToHexString(SHA256.HashData(fileBytes))
        ValidateExpectedSha256(expectedSha256Hex, requireExpectedSha256, actualSha256, errors)

        Dim content As String
        ' With throwOnInvalidBytes set, malformed sequences raise DecoderFallbackException instead
        ' of silently becoming U+FFFD.
        Dim utf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)

        Try
            content = utf8.GetString(fileBytes)
        Catch ex As DecoderFallbackException
            errors.Add("Die Passphrase-Wortliste ist kein gültiges UTF-8.")
            Return CreateResult(filePath, actualSha256, words, errors)
        End Try

        ' GetString keeps a leading BOM as U+FEFF; removing it keeps the first word from failing
        ' the letter check.
        If content.Length > 0 AndAlso content(0) = ChrW(&HFEFF) Then
            content = content.Substring(1)
        End If

        ' CRLF is replaced first so it becomes one LF, not two. Only one trailing LF is removed,
        ' so "a\n\n" becomes "a\n", splits into "a" and "", and reports an empty line.
        content = content.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        If content.EndsWith(vbLf, StringComparison.Ordinal) Then
            content = content.Substring(0, content.Length - 1)
        End If

        ' Reached for a zero-byte file, a BOM alone or a single line break.
        If content.Length = 0 Then
            errors.Add("Die Passphrase-Wortliste ist leer.")
            Return CreateResult(filePath, actualSha256, words, errors)
        End If

        ' StringSplitOptions.None keeps empty entries, so blank lines are counted and reported
        ' with their line numbers.
        words = content.Split({vbLf}, StringSplitOptions.None)

        If words.Length <> expectedWordCount Then
            errors.Add($"Die Wortliste enthält {words.Length:N0} statt genau {expectedWordCount:N0} Wörter.")
        End If

        ' Records each word's first line number so that duplicate messages can point back to it.
        Dim firstLineByWord As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim forbiddenSet As HashSet(Of String) = BuildForbiddenSet(forbiddenWords)
        Dim index As Integer

        For index = 0 To words.Length - 1

            Dim lineNumber As Integer = index + 1
            Dim word As String = words(index)

            ' An empty line skips the other checks and is never added to the duplicate map.
            If word.Length = 0 Then
                errors.Add($"Zeile {lineNumber:N0} ist leer.")
                Continue For
            End If

            ' Length counts UTF-16 characters, so a word with umlauts can fail both this check and
            ' the letter check.
            If word.Length < minWordLength OrElse word.Length > maxWordLength Then
                errors.Add($"Zeile {lineNumber:N0}: '{word}' hat {word.Length} Zeichen; erlaubt sind {minWordLength} bis {maxWordLength}.")
            End If

            If Not IsLowercaseAsciiWord(word) Then
                errors.Add($"Zeile {lineNumber:N0}: '{word}' enthält unzulässige Zeichen. Erlaubt sind ausschließlich a bis z.")
            End If

            Dim firstLine As Integer
            If firstLineByWord.TryGetValue(word, firstLine) Then
                errors.Add($"Zeile {lineNumber:N0}: '{word}' ist ein Duplikat von Zeile {firstLine:N0}.")
            Else
                firstLineByWord.Add(word, lineNumber)
            End If

            ' Compared ordinally against the trimmed exclusion entries, so case must match
            ' exactly.
            If forbiddenSet IsNot Nothing AndAlso forbiddenSet.Contains(word) Then
                errors.Add($"Zeile {lineNumber:N0}: '{word}' steht auf der Ausschlussliste.")
            End If
        Next

        ' This is separate from the line count. For example, 8192 lines with one duplicate give
        ' 8191 unique words, so both the duplicate message and this message appear. Empty lines
        ' are never counted as unique.
        If firstLineByWord.Count <> expectedWordCount Then
            errors.Add($"Die Wortliste enthält {firstLineByWord.Count:N0} eindeutige Wörter; erforderlich sind genau {expectedWordCount:N0}.")
        End If

        Return CreateResult(filePath, actualSha256, words, errors)
    End Function

    Private Shared Sub ValidateExpectedSha256(expectedSha256Hex As String,
                                              requireExpectedSha256 As Boolean,
                                              actualSha256 As String,
                                              errors As List(Of String))

        ' A blank expected hash counts as an error only when the caller requires one.
        If String.IsNullOrWhiteSpace(expectedSha256Hex) Then
            If requireExpectedSha256 Then
                errors.Add("Die erwartete SHA-256-Prüfsumme ist nicht festgelegt.")
            End If
            Return
        End If

        ' Trimmed and uppercased because Convert.ToHexString produces uppercase hex and the
        ' comparison is ordinal.
        Dim normalizedExpected As String = expectedSha256Hex.Trim().ToUpperInvariant()
        If normalizedExpected.Length <> 64 OrElse Not normalizedExpected.All(AddressOf IsHexCharacter) Then
            errors.Add("Die erwartete SHA-256-Prüfsumme muss aus genau 64 Hex-Zeichen bestehen.")
            ' A malformed expected value is reported without also reporting a mismatch.
            Return
        End If

        If Not String.Equals(normalizedExpected, actualSha256, StringComparison.Ordinal) Then
            errors.Add("Die SHA-256-Prüfsumme der Passphrase-Wortliste stimmt nicht mit der freigegebenen Version überein.")
        End If
    End Sub

    Private Shared Function BuildForbiddenSet(forbiddenWords As IEnumerable(Of String)) As HashSet(Of String)

        ' Returning Nothing makes ValidateCore skip the exclusion check entirely.
        If forbiddenWords Is Nothing Then
            Return Nothing
        End If

        ' Blank entries are dropped and the rest trimmed, so " Wort " excludes "Wort".
        Return New HashSet(Of String)(
            forbiddenWords.
            Where(Function(word) Not String.IsNullOrWhiteSpace(word)).
            Select(Function(word) word.Trim()),
            StringComparer.Ordinal)
    End Function

    Private Shared Function IsLowercaseAsciiWord(word As String) As Boolean

        For Each character As Char In word
            ' Accepts only the ASCII range a to z; uppercase letters, umlauts, ß, digits and
            ' whitespace all fail. An empty string passes here, but empty lines are handled before
            ' this is called.
            If character < "a"c OrElse character > "z"c Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function IsHexCharacter(character As Char) As Boolean

        ' Only uppercase A to F is accepted, since the caller has already uppercased the input.
        Return (character >= "0"c AndAlso character <= "9"c) OrElse
               (character >= "A"c AndAlso character <= "F"c)
    End Function

    Private Shared Function CreateResult(filePath As String,
                                         actualSha256 As String,
                                         words As String(),
                                         errors As List(Of String)) As HeimdallPassphraseWordlistValidationResult

        ' The Nothing path is mapped to an empty string and the arrays are handed over as copies.
        Return New HeimdallPassphraseWordlistValidationResult(
            If(filePath, String.Empty),
            actualSha256,
            CType(words.Clone(), String()),
            errors.ToArray())
    End Function

End Class

''' <summary>
''' An immutable snapshot of one validation run: path, computed hash, decoded words and error
''' messages.
''' </summary>
Public NotInheritable Class HeimdallPassphraseWordlistValidationResult

    Private ReadOnly _words As String()
    Private ReadOnly _errors As String()

    Friend Sub New(sourcePath As String,
                   sha256Hex As String,
                   wordList As String(),
                   errorList As String())

        FilePath = If(sourcePath, String.Empty)
        Sha256 = If(sha256Hex, String.Empty)
        ' The constructor copies the arrays, so later changes to the caller's arrays cannot alter
        ' the result.
        _words = If(wordList Is Nothing, Array.Empty(Of String)(), CType(wordList.Clone(), String()))
        _errors = If(errorList Is Nothing, Array.Empty(Of String)(), CType(errorList.Clone(), String()))
    End Sub

    Public ReadOnly Property FilePath As String
    Public ReadOnly Property Sha256 As String

    Public ReadOnly Property Words As IReadOnlyList(Of String)
        Get
            ' Wraps the array in a read-only view, so callers cannot replace entries.
            Return Array.AsReadOnly(_words)
        End Get
    End Property

    Public ReadOnly Property Errors As IReadOnlyList(Of String)
        Get
            Return Array.AsReadOnly(_errors)
        End Get
    End Property

    Public ReadOnly Property WordCount As Integer
        Get
            Return _words.Length
        End Get
    End Property

    Public ReadOnly Property UniqueWordCount As Integer
        Get
            ' Recomputed ordinally on every access; it is 0 when validation stopped before
            ' splitting the text.
            Return _words.Distinct(StringComparer.Ordinal).Count()
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            ' Validity depends only on the error list, not on the hash or the word count.
            Return _errors.Length = 0
        End Get
    End Property

    ''' <summary>
    ''' Returns a one-line success text when valid; otherwise it joins all error messages with the
    ''' platform's line separator.
    ''' </summary>
    Public Function BuildSummary() As String

        If IsValid Then
            Return $"Wortliste gültig: {WordCount:N0} Wörter, SHA-256 {Sha256}."
        End If

        Return String.Join(Environment.NewLine, _errors)
    End Function

End Class
