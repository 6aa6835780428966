' Loads four text word lists once per process and answers lookup questions against them for
' password analysis. The private constructor finds the data folder, checks each file's SHA-256
' against a built-in hash, then fills the lookup sets and per-source counters. Every failure is
' recorded in a shared error list instead of being thrown, so loading always finishes. IsReady and
' StatusText report the result from those errors and counters. Nothing changes after construction,
' so the lookups only read shared state.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Helpers

    Public NotInheritable Class PasswordAnalysisDatabaseV1

        Private Const GermanFileName As String = "heimdall-analysis-de-v1.txt"
        Private Const EnglishFileName As String = "heimdall-analysis-en-v1.txt"
        Private Const CommonPasswordsFileName As String = "heimdall-common-passwords-v1.txt"
        Private Const KeyboardPatternsFileName As String = "heimdall-keyboard-patterns-v1.txt"

        ''' <summary>
        ''' Hashes are compared case-insensitively with the lowercase hex that ComputeSha256
        ''' produces; changing any byte of a data file, including line endings, makes it fail
        ''' validation.
        ''' </summary>
        Private Const GermanSha256 As String = "5d7e672ac7360a0276c46742758a7e6ea90a08e80de4435fd559fe014ac0525c"
        Private Const EnglishSha256 As String = "1b9fd6c9aeefd80b6e9d308567b269398d498aae575fb999e37d8441c60dc3a3"
        Private Const CommonPasswordsSha256 As String = "f833717b00923836875738c8c908072a6c34d0c6e2d26e54c23a7fa11f1cad4c"
        Private Const KeyboardPatternsSha256 As String = "934313a72416d89693dcd3d170bdc36d504f6147814d07dc4a4937bebd72924c"

        ''' <summary>
        ''' Lookups ignore case, so "PASSWORD" matches a stored "password".
        ''' </summary>
        Private ReadOnly _commonPasswords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds the normalized words from both the German and English dictionaries in one set;
        ''' entries are already lowercase a–z only, so an ordinal comparison is enough.
        ''' </summary>
        Private ReadOnly _commonWords As New HashSet(Of String)(StringComparer.Ordinal)
        Private ReadOnly _keyboardPatterns As New List(Of String)
        Private ReadOnly _errors As New List(Of String)
        Private ReadOnly _dataDirectory As String

        ''' <summary>
        ''' These counters count every non-comment, non-blank line read, including lines too short
        ''' to be stored, so they can be larger than the sets.
        ''' </summary>
        Private _germanEntryCount As Integer
        Private _englishEntryCount As Integer
        Private _commonPasswordEntryCount As Integer
        Private _keyboardPatternEntryCount As Integer

        ''' <summary>
        ''' ExecutionAndPublication runs the constructor exactly once, even when several threads ask
        ''' for Current at the same moment.
        ''' </summary>
        Private Shared ReadOnly LazyCurrent As New Lazy(Of PasswordAnalysisDatabaseV1)(
            Function() New PasswordAnalysisDatabaseV1(),
            System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

        Private Sub New()
            _dataDirectory = ResolveDataDirectory()

            LoadDictionaryFile(GermanFileName, GermanSha256, _germanEntryCount)
            LoadDictionaryFile(EnglishFileName, EnglishSha256, _englishEntryCount)
            LoadCommonPasswordFile(CommonPasswordsFileName, CommonPasswordsSha256, _commonPasswordEntryCount)
            LoadKeyboardPatternFile(KeyboardPatternsFileName, KeyboardPatternsSha256, _keyboardPatternEntryCount)

            ' Sorts by length, longest first, then ordinally, so "qwerty", "asd", "qwe" becomes
            ' "qwerty", "asd", "qwe", and the order does not depend on HashSet enumeration.
            _keyboardPatterns.Sort(Function(leftValue, rightValue)
                                       Dim lengthComparison = rightValue.Length.CompareTo(leftValue.Length)
                                       If lengthComparison <> 0 Then Return lengthComparison
                                       Return StringComparer.Ordinal.Compare(leftValue, rightValue)
                                   End Function)
        End Sub

        Public Shared ReadOnly Property Current As PasswordAnalysisDatabaseV1
            Get
                Return LazyCurrent.Value
            End Get
        End Property

        ''' <summary>
        ''' Forces the one-time load early so the first caller of Current does not pay for file
        ''' hashing and reading.
        ''' </summary>
        Public Shared Sub WarmUp()
            Dim database = Current
            Dim _unused = database.EntryCount
        End Sub

        Public ReadOnly Property DataDirectory As String
            Get
                Return _dataDirectory
            End Get
        End Property

        ''' <summary>
        ''' True only if no file reported an error and each of the four sources counted at least one
        ''' entry.
        ''' </summary>
        Public ReadOnly Property IsReady As Boolean
            Get
                Return _errors.Count = 0 AndAlso
                       _germanEntryCount > 0 AndAlso
                       _englishEntryCount > 0 AndAlso
                       _commonPasswordEntryCount > 0 AndAlso
                       _keyboardPatternEntryCount > 0
            End Get
        End Property

        Public ReadOnly Property EntryCount As Integer
            Get
                Return _germanEntryCount +
                       _englishEntryCount +
                       _commonPasswordEntryCount +
                       _keyboardPatternEntryCount
            End Get
        End Property

        Public ReadOnly Property GermanEntryCount As Integer
            Get
                Return _germanEntryCount
            End Get
        End Property

        Public ReadOnly Property EnglishEntryCount As Integer
            Get
                Return _englishEntryCount
            End Get
        End Property

        Public ReadOnly Property CommonPasswordEntryCount As Integer
            Get
                Return _commonPasswordEntryCount
            End Get
        End Property

        Public ReadOnly Property KeyboardPatternEntryCount As Integer
            Get
                Return _keyboardPatternEntryCount
            End Get
        End Property

        ''' <summary>
        ''' Reports readiness with the total entry count, an "incomplete" message when no error was
        ''' logged but some source is empty, or otherwise all logged errors joined by " | ".
        ''' </summary>
        Public ReadOnly Property StatusText As String
            Get
                If IsReady Then
                    Return "Heimdall Password Intelligence DB v1 bereit · " & EntryCount.ToString("N0") & " Einträge"
                End If

                If _errors.Count = 0 Then
                    Return "Heimdall Password Intelligence DB v1 unvollständig."
                End If

                Return String.Join(" | ", _errors)
            End Get
        End Property

        Public Function IsCommonPassword(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            Return _commonPasswords.Contains(value.Trim())
        End Function

        ''' <summary>
        ''' Normalizes the input the same way as the stored words, so "Straße" matches a stored
        ''' "strasse"; results shorter than four letters always return False.
        ''' </summary>
        Public Function IsCommonWord(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            Dim normalizedValue = NormalizeDictionaryEntry(value)
            If normalizedValue.Length < 4 Then Return False
            Return _commonWords.Contains(normalizedValue)
        End Function

        ''' <summary>
        ''' Returns the internal sorted list itself, not a copy, through a read-only interface.
        ''' </summary>
        Public Function GetKeyboardPatterns() As IReadOnlyList(Of String)
            Return _keyboardPatterns
        End Function

        ''' <summary>
        ''' Adds nothing unless the file passes validation; if reading fails partway, the lines read
        ''' so far stay in the set and the counter, and the error makes IsReady false.
        ''' </summary>
        Private Sub LoadDictionaryFile(fileName As String, expectedSha256 As String, ByRef sourceEntryCount As Integer)
            Dim filePath = System.IO.Path.Combine(DataDirectory, fileName)
            If Not ValidatePublishedFile(filePath, fileName, expectedSha256) Then Return

            Try
                For Each rawLine In File.ReadLines(filePath, Encoding.UTF8)
                    Dim trimmed = rawLine.Trim()
                    If trimmed.Length = 0 OrElse trimmed.StartsWith("#", StringComparison.Ordinal) Then Continue For

                    ' Counted before the length check, so short words still raise the counter.
                    sourceEntryCount += 1
                    Dim normalizedValue = NormalizeDictionaryEntry(trimmed)
                    If normalizedValue.Length >= 4 Then
                        _commonWords.Add(normalizedValue)
                    End If
                Next
            Catch ex As Exception
                _errors.Add(fileName & ": Lesefehler (" & ex.Message & ")")
                Return
            End Try
        End Sub

        Private Sub LoadCommonPasswordFile(fileName As String, expectedSha256 As String, ByRef sourceEntryCount As Integer)
            Dim filePath = System.IO.Path.Combine(DataDirectory, fileName)
            If Not ValidatePublishedFile(filePath, fileName, expectedSha256) Then Return

            Try
                For Each rawLine In File.ReadLines(filePath, Encoding.UTF8)
                    Dim trimmed = rawLine.Trim()
                    If trimmed.Length = 0 OrElse trimmed.StartsWith("#", StringComparison.Ordinal) Then Continue For

                    sourceEntryCount += 1
                    _commonPasswords.Add(trimmed)
                Next
            Catch ex As Exception
                _errors.Add(fileName & ": Lesefehler (" & ex.Message & ")")
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Patterns are lowercased before the comment check and deduplicated in a local set, and
        ''' only patterns of at least three characters are kept. They are added to the shared list
        ''' only after the whole file has been read.
        ''' </summary>
        Private Sub LoadKeyboardPatternFile(fileName As String, expectedSha256 As String, ByRef sourceEntryCount As Integer)
            Dim filePath = System.IO.Path.Combine(DataDirectory, fileName)
            If Not ValidatePublishedFile(filePath, fileName, expectedSha256) Then Return

            Try
                Dim patterns As New HashSet(Of String)(StringComparer.Ordinal)
                For Each rawLine In File.ReadLines(filePath, Encoding.UTF8)
                    Dim trimmed = rawLine.Trim().ToLowerInvariant()
                    If trimmed.Length = 0 OrElse trimmed.StartsWith("#", StringComparison.Ordinal) Then Continue For

                    sourceEntryCount += 1
                    If trimmed.Length >= 3 Then
                        patterns.Add(trimmed)
                    End If
                Next

                _keyboardPatterns.AddRange(patterns)
            Catch ex As Exception
                _errors.Add(fileName & ": Lesefehler (" & ex.Message & ")")
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Adds one error per failed file: missing, hash mismatch, or an exception while hashing.
        ''' Returns True only when the content matches the expected hash.
        ''' </summary>
        Private Function ValidatePublishedFile(filePath As String, fileName As String, expectedSha256 As String) As Boolean
            If Not File.Exists(filePath) Then
                _errors.Add(fileName & ": fehlt")
                Return False
            End If

            Try
                If Not String.Equals(ComputeSha256(filePath), expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                    _errors.Add(fileName & ": SHA-256 stimmt nicht")
                    Return False
                End If
                Return True
            Catch ex As Exception
                _errors.Add(fileName & ": Integritätsprüfung fehlgeschlagen (" & ex.Message & ")")
                Return False
            End Try
        End Function

        Private Shared Function ComputeSha256(filePath As String) As String
            Using stream = File.OpenRead(filePath)
                Using sha = SHA256.Create()
                    Return Convert.ToHexString(sha.ComputeHash(stream)).ToLowerInvariant()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' FormKC first composes decomposed umlauts so the replacements find them, then anything
        ''' outside a–z is dropped. For example, "Über-1" becomes "über-1", then "ueber-1", then
        ''' "ueber".
        ''' </summary>
        Private Shared Function NormalizeDictionaryEntry(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty

            Dim normalizedValue = value.Normalize(System.Text.NormalizationForm.FormKC).ToLowerInvariant()
            normalizedValue = normalizedValue.Replace("ä", "ae").
                                              Replace("ö", "oe").
                                              Replace("ü", "ue").
                                              Replace("ß", "ss")

            Dim builder As New StringBuilder(normalizedValue.Length)
            For Each character In normalizedValue
                If character >= "a"c AndAlso character <= "z"c Then
                    builder.Append(character)
                End If
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Tries the base directory, then the current directory, then walks up from the base
        ''' directory through itself and at most eight parents. If none has Data\PasswordAnalysis,
        ''' it still returns the first path, so each file is later reported as missing.
        ''' </summary>
        Private Shared Function ResolveDataDirectory() As String
            Dim directFolder = System.IO.Path.Combine(AppContext.BaseDirectory, "Data", "PasswordAnalysis")
            If Directory.Exists(directFolder) Then Return directFolder

            Dim currentDirectoryFolder = System.IO.Path.Combine(Directory.GetCurrentDirectory(), "Data", "PasswordAnalysis")
            If Directory.Exists(currentDirectoryFolder) Then Return currentDirectoryFolder

            Dim searchDirectory As DirectoryInfo = New DirectoryInfo(AppContext.BaseDirectory)
            For i = 0 To 8
                If searchDirectory Is Nothing Then Exit For

                Dim candidate = System.IO.Path.Combine(searchDirectory.FullName, "Data", "PasswordAnalysis")
                If Directory.Exists(candidate) Then Return candidate
                searchDirectory = searchDirectory.Parent
            Next

            Return directFolder
        End Function

    End Class

End Namespace
