' Rates one password on the local machine. It starts from a raw entropy estimate (length times
' log2 of the character pool) and subtracts penalty bits for what it finds: common-password hits
' (exact, or after de-leeting and stripping decorations or suffixes), dictionary segments,
' keyboard patterns, sequences, repeated blocks, dates, years and numeric suffixes. Analyze is the
' only public entry point. It builds four normalized forms of the input and hands them to the
' Apply* steps, which append German pattern, warning and suggestion texts and add to one
' penaltyBits total passed by reference. Analyze then caps the effective entropy and derives
' score, rating, attack hint and summary in that order, because each later step reads what the
' earlier ones set. All lookups go through PasswordAnalysisDatabaseV1.Current; the only other
' shared state is the static compiled regexes.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Helpers

    ''' <summary>
    ''' Password analysis for Heimdall.
    ''' It evaluates structure, known passwords, dictionary phrases, patterns,
    ''' character composition and a conservative offline-attack entropy estimate.
    ''' The analysis runs locally and does not contact external APIs.
    ''' </summary>
    Public NotInheritable Class PasswordAnalysisHelper

        ''' <summary>
        ''' Private so the class cannot be instantiated; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A 19xx or 20xx year standing alone: the lookarounds reject a year embedded in a longer
        ''' digit run, so "12019" does not match.
        ''' </summary>
        Private Shared ReadOnly YearRegex As New Regex("(?<!\d)(?:19|20)\d{2}(?!\d)", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Day 1–31, month 1–12, optional . - / separators, then a 2- or 4-digit year, as in
        ''' "24.12.1990" or "241290". It is loose enough that a plain run such as "1111" also reads
        ''' as d-m-yy.
        ''' </summary>
        Private Shared ReadOnly DateRegex As New Regex("(?<!\d)(?:0?[1-9]|[12]\d|3[01])[.\-/]?(?:0?[1-9]|1[0-2])[.\-/]?(?:(?:19|20)?\d{2})(?!\d)", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Three or more identical characters in a row, e.g. "aaa".
        ''' </summary>
        Private Shared ReadOnly RepeatedCharRegex As New Regex("(.)\1{2,}", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Applied only to lowercased lookup strings, so anything outside a-z0-9 at the end counts
        ''' as decoration, including non-ASCII characters.
        ''' </summary>
        Private Shared ReadOnly TrailingDecorationRegex As New Regex("[^a-z0-9]+$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        Private Shared ReadOnly LeadingDecorationRegex As New Regex("^[^a-z0-9]+", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        Private Shared ReadOnly TrailingYearRegex As New Regex("(?:19|20)\d{2}$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Up to four trailing digits. StripCommonSuffix runs this after TrailingYearRegex.
        ''' </summary>
        Private Shared ReadOnly TrailingDigitsRegex As New Regex("\d{1,4}$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Returns Nothing for null or empty input, so callers must check for it. Whitespace-only
        ''' input is still analyzed.
        ''' </summary>
        Public Shared Function Analyze(password As String) As PasswordAnalysisResult
            If String.IsNullOrEmpty(password) Then
                Return Nothing
            End If

            Dim result As New PasswordAnalysisResult()
            Dim database = PasswordAnalysisDatabaseV1.Current

            result.Length = password.Length
            ' These flags use Unicode categories, so non-ASCII letters and digits count here.
            ' EstimateCharacterPool counts ASCII ranges separately.
            result.HasUppercase = password.Any(Function(ch) Char.IsUpper(ch))
            result.HasLowercase = password.Any(Function(ch) Char.IsLower(ch))
            result.HasNumbers = password.Any(Function(ch) Char.IsDigit(ch))
            result.HasWhitespace = password.Any(Function(ch) Char.IsWhiteSpace(ch))
            result.HasSymbols = password.Any(Function(ch) Not Char.IsLetterOrDigit(ch) AndAlso Not Char.IsWhiteSpace(ch))
            result.CharacterPoolSize = EstimateCharacterPool(password)
            ' Example: "Passwort1!" has length 10 and pool 26+26+10+33 = 95; log2(95) ≈ 6.57,
            ' giving about 65.7 raw bits.
            result.EstimatedEntropy = EstimateRawEntropy(result.Length, result.CharacterPoolSize)
            result.DatabaseStatus = database.StatusText
            result.DatabaseEntryCount = database.EntryCount

            ' The dictionary forms keep only letters and digits. The lookup forms keep symbols,
            ' and both de-leeted variants map digits and symbols such as @, 0 and $ to letters.
            Dim normalized = NormalizeForDictionary(password, applyLeet:=False)
            Dim deLeet = NormalizeForDictionary(password, applyLeet:=True)
            Dim passwordNormalized = NormalizeForPasswordLookup(password, applyLeet:=False)
            Dim passwordDeLeet = NormalizeForPasswordLookup(password, applyLeet:=True)

            ' The property is passed ByRef, so VB copies the found candidate back into
            ' CommonPasswordMatch after the call.
            Dim commonKind = FindCommonPasswordMatch(passwordNormalized, passwordDeLeet, database, result.CommonPasswordMatch)
            If commonKind = CommonMatchKind.Exact Then
                result.IsCommonPassword = True
            ElseIf commonKind = CommonMatchKind.TransformedVariant Then
                result.IsCommonPasswordVariant = True
            End If

            ' Analysis continues with an incomplete database; the warning only reports that
            ' lookups may miss.
            If Not database.IsReady Then
                result.Warnings.Add("Die Passwortanalyse-Datenbasis ist unvollständig: " & database.StatusText)
                result.Suggestions.Add("Prüfe die vier Heimdall-v1-Datendateien unter Data\PasswordAnalysis.")
            End If

            result.DictionaryMatches = FindDictionaryMatches(normalized, deLeet, database)
            ' Must run before ApplyDictionaryFindings, which picks its penalty factor from
            ' IsPassphraseLike.
            result.IsPassphraseLike = IsLikelyPassphrase(password, result.DictionaryMatches)

            ' Running total that every penalizing Apply step adds to by reference. Length and
            ' composition steps add nothing.
            Dim penaltyBits As Double = 0

            ApplyCommonPasswordFindings(result, commonKind, penaltyBits)
            ApplyLengthFindings(result)
            ' Penalties here scale with EstimatedEntropy, so a long raw password loses
            ' proportionally more bits for the same dictionary coverage.
            ApplyDictionaryFindings(result, normalized, penaltyBits)
            ApplyPatternFindings(result, password, normalized, database, penaltyBits)
            ApplyCompositionFindings(result)

            ' Floored at zero because penalties can exceed the raw estimate; an exact common hit
            ' alone subtracts 80 bits.
            result.EffectiveEntropy = Math.Max(0, result.EstimatedEntropy - penaltyBits)

            ' Passphrases get a second ceiling that values each distinct word at 12 bits and each
            ' normalized character no word covers at 4 bits. Example: four words covering all of a
            ' 21-character normalized string give 4×12 + 0 = 48 bits, even if the raw estimate is
            ' far higher.
            If result.IsPassphraseLike Then
                Dim uniqueWordCount = result.DictionaryMatches.Distinct(StringComparer.Ordinal).Count()
                Dim dictionaryChars = result.DictionaryMatches.Sum(Function(word) word.Length)
                ' The normal and de-leeted passes can both contribute words, so the summed word
                ' length may exceed the string length; Max keeps the remainder from going
                ' negative.
                Dim uncoveredChars = Math.Max(0, normalized.Length - dictionaryChars)
                Dim randomWordBits = uniqueWordCount * 12.0 + uncoveredChars * 4.0
                result.EffectiveEntropy = Math.Min(result.EffectiveEntropy, randomWordBits)
            End If

            ' Hard ceilings on top of the penalties: 12 bits for an exact known password, 24 for a
            ' transformed variant.
            If result.IsCommonPassword Then
                result.EffectiveEntropy = Math.Min(result.EffectiveEntropy, 12)
            ElseIf result.IsCommonPasswordVariant Then
                result.EffectiveEntropy = Math.Min(result.EffectiveEntropy, 24)
            End If

            ' Order matters: CalculateScore reads the final effective entropy and flags, the hint
            ' and summary read the score, and BuildSummary reads the warnings before
            ' AddFinalSuggestions adds more text.
            result.EntropyText = EntropyBand(result.EstimatedEntropy)
            result.EffectiveEntropyText = EntropyBand(result.EffectiveEntropy)
            result.Score = CalculateScore(result)
            result.Rating = RatingForScore(result.Score)
            result.AttackTimeHint = BuildAttackHint(result)
            result.Summary = BuildSummary(result)

            AddFinalSuggestions(result)

            ' Deduplication runs last because several steps can add the same text, for example
            ' duplicate dictionary warnings.
            Deduplicate(result.DetectedPatterns)
            Deduplicate(result.DictionaryMatches)
            Deduplicate(result.Warnings)
            Deduplicate(result.Suggestions)

            Return result
        End Function

        ''' <summary>
        ''' FormKC folds compatibility forms such as fullwidth letters into ordinary characters. The
        ''' string is then lowercased invariantly and German umlauts and ß are transliterated. With
        ''' applyLeet, "P@ssw0rd" becomes "password" and "123" becomes "i2e". Null or whitespace
        ''' yields an empty string, and only outer whitespace is trimmed.
        ''' </summary>
        Friend Shared Function NormalizeForPasswordLookup(value As String, applyLeet As Boolean) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Dim normalized = value.Normalize(NormalizationForm.FormKC).ToLowerInvariant()
            normalized = normalized.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace("ß", "ss")

            If applyLeet Then
                normalized = normalized.Replace("@", "a")
                normalized = normalized.Replace("4", "a")
                normalized = normalized.Replace("8", "b")
                normalized = normalized.Replace("3", "e")
                normalized = normalized.Replace("1", "i")
                normalized = normalized.Replace("0", "o")
                normalized = normalized.Replace("5", "s")
                normalized = normalized.Replace("$", "s")
                normalized = normalized.Replace("7", "t")
            End If

            Return normalized.Trim()
        End Function

        ''' <summary>
        ''' Builds on the lookup form and then drops everything that is not a letter or digit, so
        ''' "Mein Hund!" becomes "meinhund". Segment search and pattern checks work on this compact
        ''' form.
        ''' </summary>
        Friend Shared Function NormalizeForDictionary(value As String, applyLeet As Boolean) As String
            Dim normalized = NormalizeForPasswordLookup(value, applyLeet)
            If normalized.Length = 0 Then
                Return String.Empty
            End If

            Dim builder As New StringBuilder(normalized.Length)
            For Each ch In normalized
                If Char.IsLetterOrDigit(ch) Then
                    builder.Append(ch)
                End If
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' The exact check uses only the non-leet lookup form. Then up to seven transformed
        ''' candidates are tried. Candidates shorter than four characters, or identical to the
        ''' input, are ignored so that trivial stripping cannot produce an Exact-like hit. Example:
        ''' "Passwort2024!" strips to "passwort2024", then to "passwort", and is reported as a
        ''' variant if "passwort" is listed. With several hits, match holds whichever one the set
        ''' enumerates first.
        ''' </summary>
        Private Shared Function FindCommonPasswordMatch(lookupValue As String,
                                                        lookupDeLeet As String,
                                                        database As PasswordAnalysisDatabaseV1,
                                                        ByRef match As String) As CommonMatchKind
            match = String.Empty
            If database.IsCommonPassword(lookupValue) Then
                match = lookupValue
                Return CommonMatchKind.Exact
            End If

            ' The set merges candidates that several transformations produce identically, so each
            ' is looked up only once.
            Dim candidates As New HashSet(Of String)(StringComparer.Ordinal)
            AddVariant(candidates, lookupDeLeet)
            AddVariant(candidates, StripCommonDecorations(lookupValue))
            AddVariant(candidates, StripCommonDecorations(lookupDeLeet))
            AddVariant(candidates, StripCommonSuffix(lookupValue))
            AddVariant(candidates, StripCommonSuffix(lookupDeLeet))
            AddVariant(candidates, StripCommonSuffix(StripCommonDecorations(lookupValue)))
            AddVariant(candidates, StripCommonSuffix(StripCommonDecorations(lookupDeLeet)))

            For Each candidate In candidates
                If candidate.Length >= 4 AndAlso Not String.Equals(candidate, lookupValue, StringComparison.Ordinal) AndAlso database.IsCommonPassword(candidate) Then
                    match = candidate
                    Return CommonMatchKind.TransformedVariant
                End If
            Next

            Return CommonMatchKind.None
        End Function

        ''' <summary>
        ''' Blank results, e.g. when stripping removed everything, are not added as candidates.
        ''' </summary>
        Private Shared Sub AddVariant(setValue As HashSet(Of String), value As String)
            If Not String.IsNullOrWhiteSpace(value) Then
                setValue.Add(value)
            End If
        End Sub

        ''' <summary>
        ''' Removes only outer runs of non-[a-z0-9] characters, so "!!hallo!!" becomes "hallo",
        ''' while symbols in the middle stay.
        ''' </summary>
        Private Shared Function StripCommonDecorations(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            Dim result = LeadingDecorationRegex.Replace(value, String.Empty)
            result = TrailingDecorationRegex.Replace(result, String.Empty)
            Return result
        End Function

        ''' <summary>
        ''' Removes at most one trailing year, then up to four more trailing digits. Example:
        ''' "hallo12024" loses "2024" and then "1", leaving "hallo".
        ''' </summary>
        Private Shared Function StripCommonSuffix(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            Dim result = value
            result = TrailingYearRegex.Replace(result, String.Empty)
            result = TrailingDigitsRegex.Replace(result, String.Empty)
            Return result
        End Function

        ''' <summary>
        ''' Segments both the plain and the de-leeted form and merges the results, distinct and
        ''' sorted longest first, so later displays show the longest words first.
        ''' </summary>
        Private Shared Function FindDictionaryMatches(normalized As String, deLeet As String, database As PasswordAnalysisDatabaseV1) As List(Of String)
            Dim matches As New List(Of String)
            FindDictionarySegments(normalized, database, matches)
            If Not String.Equals(normalized, deLeet, StringComparison.Ordinal) Then
                FindDictionarySegments(deLeet, database, matches)
            End If

            ' The de-leeted pass is skipped when it equals the plain form, so no lookups are
            ' repeated.
            Return matches.Distinct(StringComparer.Ordinal).OrderByDescending(Function(word) word.Length).ToList()
        End Function

        ''' <summary>
        ''' Greedy left-to-right scan. At each position it tries the longest segment first, from 32
        ''' characters down to 4. On a hit it jumps past the word, so shorter words inside it are
        ''' not reported; otherwise it moves one character on. Example: with "mein" and "hund"
        ''' listed, "meinhund" yields both.
        ''' </summary>
        Private Shared Sub FindDictionarySegments(value As String, database As PasswordAnalysisDatabaseV1, matches As List(Of String))
            If String.IsNullOrEmpty(value) OrElse value.Length < 4 Then
                Return
            End If

            Dim maxSegmentLength = Math.Min(32, value.Length)
            Dim index = 0
            ' Stops once fewer than four characters remain, since shorter segments are never
            ' looked up.
            While index <= value.Length - 4
                Dim bestMatch As String = Nothing

                ' The upper bound also shrinks to the characters left after index, so Substring
                ' stays in range.
                For segmentLength = Math.Min(maxSegmentLength, value.Length - index) To 4 Step -1
                    Dim segment = value.Substring(index, segmentLength)
                    If database.IsCommonWord(segment) Then
                        bestMatch = segment
                        Exit For
                    End If
                Next

                If bestMatch IsNot Nothing Then
                    matches.Add(bestMatch)
                    index += bestMatch.Length
                Else
                    index += 1
                End If
            End While
        End Sub

        ''' <summary>
        ''' A passphrase needs at least 20 characters in the original password, including spaces and
        ''' symbols, at least four dictionary matches, and at least three distinct ones.
        ''' </summary>
        Private Shared Function IsLikelyPassphrase(password As String, matches As List(Of String)) As Boolean
            If password.Length < 20 OrElse matches Is Nothing OrElse matches.Count < 4 Then
                Return False
            End If

            Dim uniqueWordCount = matches.Distinct(StringComparer.Ordinal).Count()
            Return uniqueWordCount >= 3
        End Function

        ''' <summary>
        ''' Penalties are 80 bits for an exact hit and 55 for a variant. Analyze also caps the
        ''' entropy to 12 or 24 bits afterwards, so these mainly steer the score and text for large
        ''' raw estimates.
        ''' </summary>
        Private Shared Sub ApplyCommonPasswordFindings(result As PasswordAnalysisResult, kind As CommonMatchKind, ByRef penaltyBits As Double)
            Select Case kind
                Case CommonMatchKind.Exact
                    result.DetectedPatterns.Add("Treffer in der lokalen Common-Password-Datenbasis")
                    result.Warnings.Add("Dieses Passwort ist als häufig verwendetes Passwort bekannt.")
                    result.Suggestions.Add("Verwende dieses Passwort nicht. Erzeuge stattdessen ein neues, unabhängiges Passwort.")
                    penaltyBits += 80

                Case CommonMatchKind.TransformedVariant
                    result.DetectedPatterns.Add("Variante eines bekannten Passworts erkannt")
                    result.Warnings.Add("Nach typischen Ersetzungen oder Anhängseln bleibt ein bekanntes Passwort übrig.")
                    result.Suggestions.Add("Zeichenersetzungen wie @, 0 oder angehängte Jahreszahlen machen ein bekanntes Passwort kaum sicherer.")
                    penaltyBits += 55
            End Select
        End Sub

        ''' <summary>
        ''' Adds only text, no penalty bits. Under 8 characters, 8–11 and 12–15 each get their own
        ''' message; 16 or more gets none. The matching score caps are in CalculateScore.
        ''' </summary>
        Private Shared Sub ApplyLengthFindings(result As PasswordAnalysisResult)
            If result.Length < 8 Then
                result.Warnings.Add("Das Passwort ist extrem kurz.")
                result.Suggestions.Add("Erhöhe die Länge deutlich; für neue Passwörter sind lange, zufällig erzeugte Werte vorzuziehen.")
            ElseIf result.Length < 12 Then
                result.Warnings.Add("Die Länge bietet nur wenig Reserve gegen Offline-Angriffe.")
                result.Suggestions.Add("Erhöhe die Passwortlänge auf mindestens 14–16 Zeichen oder nutze eine lange zufällige Passphrase.")
            ElseIf result.Length < 16 Then
                result.Suggestions.Add("Die Länge ist brauchbar; zusätzliche Länge erhöht die Sicherheitsreserve deutlich.")
            End If
        End Sub

        ''' <summary>
        ''' ratio is the share of the normalized string covered by dictionary words, capped at 1.
        ''' The factor is 0.12 for passphrases, 0.35 when words cover at least half, else 0.18.
        ''' Example: "Sonne2024" has 9 normalized characters and the match "sonne" covers 5, so the
        ''' ratio is about 0.556. The raw entropy is 9×log2(62) ≈ 53.6, giving a penalty of about
        ''' 53.6×0.556×0.35 ≈ 10.4 bits.
        ''' </summary>
        Private Shared Sub ApplyDictionaryFindings(result As PasswordAnalysisResult, normalized As String, ByRef penaltyBits As Double)
            If result.DictionaryMatches.Count = 0 Then
                Return
            End If

            Dim dictionaryChars = result.DictionaryMatches.Sum(Function(word) word.Length)
            Dim ratio = Math.Min(1.0, dictionaryChars / Math.Max(1.0, normalized.Length))

            ' Lists at most six words, the longest ones, because the list is sorted by length.
            result.DetectedPatterns.Add("Wörterbuchbestandteile: " & String.Join(", ", result.DictionaryMatches.Take(6)))

            If result.IsPassphraseLike Then
                result.Warnings.Add("Mehrere Wörter wurden erkannt. Die Stärke hängt stark davon ab, ob die Wörter wirklich zufällig gewählt wurden.")
                result.Suggestions.Add("Bei Passphrases sollten die Wörter zufällig aus einer großen Liste gewählt werden und nicht zusammen eine bekannte Aussage bilden.")
                penaltyBits += result.EstimatedEntropy * ratio * 0.12
            ElseIf ratio >= 0.5 Then
                result.Warnings.Add("Ein großer Teil des Passworts besteht aus leicht erratbaren Wörterbuchbestandteilen.")
                result.Suggestions.Add("Vermeide persönliche oder naheliegende Wörter und verwende stattdessen kryptografisch zufällige Zeichen.")
                penaltyBits += result.EstimatedEntropy * ratio * 0.35
            Else
                result.Warnings.Add("Vorhersagbare Wörterbuchbestandteile wurden erkannt.")
                penaltyBits += result.EstimatedEntropy * ratio * 0.18
            End If
        End Sub

        ''' <summary>
        ''' Keyboard, sequence, block and suffix checks use the compact normalized form. The
        ''' repeated-character, date and year regexes use lower, which keeps separators so DateRegex
        ''' can see ".", "-" and "/". Block versus single character and date versus year are ElseIf
        ''' pairs, so only the stronger finding of each pair is charged.
        ''' </summary>
        Private Shared Sub ApplyPatternFindings(result As PasswordAnalysisResult,
                                                password As String,
                                                normalized As String,
                                                database As PasswordAnalysisDatabaseV1,
                                                ByRef penaltyBits As Double)
            Dim lower = password.Normalize(NormalizationForm.FormKC).ToLowerInvariant()

            Dim keyboard = FindKeyboardPattern(normalized, database)
            If keyboard IsNot Nothing Then
                result.DetectedPatterns.Add("Tastaturmuster erkannt: " & keyboard)
                result.Warnings.Add("Tastaturfolgen werden bei regelbasierten Angriffen sehr früh ausprobiert.")
                penaltyBits += 16
            End If

            Dim sequence = FindSequence(normalized)
            If sequence IsNot Nothing Then
                result.DetectedPatterns.Add("Sequenz erkannt: " & sequence)
                result.Warnings.Add("Fortlaufende Zeichen- oder Zahlenfolgen reduzieren den effektiven Suchraum.")
                penaltyBits += 12
            End If

            Dim repeatedBlock = FindRepeatedBlock(normalized)
            If repeatedBlock IsNot Nothing Then
                result.DetectedPatterns.Add("Wiederholter Block erkannt: " & repeatedBlock)
                result.Warnings.Add("Wiederholte Blöcke erhöhen die Länge, aber deutlich weniger die tatsächliche Sicherheit.")
                penaltyBits += 16
            ElseIf RepeatedCharRegex.IsMatch(lower) Then
                result.DetectedPatterns.Add("Mehrfach wiederholte Zeichen erkannt")
                result.Warnings.Add("Mehrfach wiederholte Zeichen sind leicht vorhersehbar.")
                penaltyBits += 8
            End If

            If DateRegex.IsMatch(lower) Then
                result.DetectedPatterns.Add("Datumsstruktur erkannt")
                result.Warnings.Add("Datumsangaben gehören zu typischen Kandidaten bei gezielten Passwortangriffen.")
                penaltyBits += 10
            ElseIf YearRegex.IsMatch(lower) Then
                result.DetectedPatterns.Add("Jahreszahl erkannt")
                result.Warnings.Add("Jahreszahlen werden häufig als vorhersehbare Passwortbestandteile verwendet.")
                penaltyBits += 6
            End If

            If HasCommonNumericSuffix(normalized) Then
                result.DetectedPatterns.Add("Typisches Zahlen-Anhängsel erkannt")
                result.Warnings.Add("Kurze angehängte Zahlen werden von Passwort-Crackern systematisch getestet.")
                penaltyBits += 6
            End If
        End Sub

        Private Shared Sub ApplyCompositionFindings(result As PasswordAnalysisResult)
            ' Counts lowercase, uppercase, digits and symbols; whitespace is not a category here.
            Dim categories = 0
            If result.HasLowercase Then categories += 1
            If result.HasUppercase Then categories += 1
            If result.HasNumbers Then categories += 1
            If result.HasSymbols Then categories += 1

            ' A single category is tolerated only from 20 characters up.
            If categories = 1 AndAlso result.Length < 20 Then
                result.Warnings.Add("Das Passwort verwendet nur eine Zeichenkategorie und ist nicht lang genug, um das gut auszugleichen.")
            End If

            If result.HasWhitespace AndAlso result.Length >= 20 Then
                result.Suggestions.Add("Leerzeichen können bei langen Passphrases sinnvoll sein; entscheidend ist eine zufällige Wortauswahl.")
            End If
        End Sub

        ''' <summary>
        ''' Patterns are tried longest first, so the reported match is the longest that occurs.
        ''' Patterns under three characters are skipped, and each pattern is also tested reversed,
        ''' so "ytrewq" is caught by "qwerty".
        ''' </summary>
        Private Shared Function FindKeyboardPattern(value As String, database As PasswordAnalysisDatabaseV1) As String
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            End If

            For Each pattern In database.GetKeyboardPatterns().OrderByDescending(Function(item) item.Length)
                If pattern.Length < 3 Then
                    Continue For
                End If

                If value.Contains(pattern, StringComparison.Ordinal) Then
                    Return pattern
                End If

                Dim reversed = New String(pattern.Reverse().ToArray())
                If value.Contains(reversed, StringComparison.Ordinal) Then
                    Return reversed
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the longest run of adjacent characters whose codes differ by exactly ±1 in one
        ''' direction, within letters or within digits only. Ties keep the earliest run because of
        ''' the strict &gt;. A direction change restarts the run at the turning character, so
        ''' "abcba" reports "abc", and "4321" is found descending.
        ''' </summary>
        Private Shared Function FindSequence(value As String) As String
            If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then
                Return Nothing
            End If

            Dim bestStart = -1
            Dim bestLength = 0
            Dim currentStart = 0
            Dim currentLength = 1
            Dim currentDirection = 0

            For i = 1 To value.Length - 1
                Dim [step] = AscW(value(i)) - AscW(value(i - 1))
                Dim isSequenceStep = Math.Abs([step]) = 1 AndAlso
                                     ((Char.IsLetter(value(i)) AndAlso Char.IsLetter(value(i - 1))) OrElse
                                      (Char.IsDigit(value(i)) AndAlso Char.IsDigit(value(i - 1))))

                ' With only one character in the run either direction is accepted; after that the
                ' step must keep the established sign.
                If isSequenceStep AndAlso (currentLength = 1 OrElse [step] = currentDirection) Then
                    currentLength += 1
                    currentDirection = [step]
                Else
                    If currentLength >= 3 AndAlso currentLength > bestLength Then
                        bestStart = currentStart
                        bestLength = currentLength
                    End If

                    currentStart = i
                    currentLength = 1
                    currentDirection = 0
                End If
            Next

            ' The last run never hits the Else branch, so it is evaluated separately after the
            ' loop.
            If currentLength >= 3 AndAlso currentLength > bestLength Then
                bestStart = currentStart
                bestLength = currentLength
            End If

            If bestStart >= 0 Then
                Return value.Substring(bestStart, bestLength)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Tries block lengths from shortest to longest, and within each the leftmost start,
        ''' counting consecutive copies. It accepts at least two copies covering four or more
        ''' characters. Example: "abab12" gives "abab"; "hallohallo" is only found at block length
        ''' 5; "xaab" gives nothing because "aa" covers only 2 characters.
        ''' </summary>
        Private Shared Function FindRepeatedBlock(value As String) As String
            If String.IsNullOrEmpty(value) OrElse value.Length < 4 Then
                Return Nothing
            End If

            For blockLength = 1 To value.Length \ 2
                For start = 0 To value.Length - blockLength * 2
                    Dim block = value.Substring(start, blockLength)
                    Dim count = 1

                    Dim nextStart = start + blockLength
                    While nextStart + blockLength <= value.Length AndAlso
                          String.Equals(value.Substring(nextStart, blockLength), block, StringComparison.Ordinal)
                        count += 1
                        nextStart += blockLength
                    End While

                    If count >= 2 AndAlso blockLength * count >= 4 Then
                        Return value.Substring(start, blockLength * count)
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Needs at least five characters. Regex.Match returns the leftmost match, so the whole
        ''' trailing digit run, up to four digits, is compared: "hallo123" counts, "hallo9123" does
        ''' not. Four-digit 19xx/20xx suffixes are left to the year check so they are not charged
        ''' twice.
        ''' </summary>
        Private Shared Function HasCommonNumericSuffix(value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length < 5 Then
                Return False
            End If

            Dim match = Regex.Match(value, "\d{1,4}$", RegexOptions.CultureInvariant)
            If Not match.Success Then
                Return False
            End If

            Dim suffix = match.Value
            If suffix.Length = 4 AndAlso (suffix.StartsWith("19", StringComparison.Ordinal) OrElse suffix.StartsWith("20", StringComparison.Ordinal)) Then
                Return False
            End If

            Return suffix = "1" OrElse suffix = "12" OrElse suffix = "123" OrElse suffix = "1234" OrElse
                   suffix = "0" OrElse suffix = "01" OrElse suffix = "007" OrElse suffix = "69"
        End Function

        ''' <summary>
        ''' Adds class sizes for ASCII lowercase (26), uppercase (26), digits (10), printable ASCII
        ''' punctuation (33) and whitespace (1), plus rough extra sizes for non-ASCII letters (32)
        ''' and non-ASCII symbols (16). Example: "Straße1" adds 26+26+10+32 = 94. The result is at
        ''' least 1.
        ''' </summary>
        Private Shared Function EstimateCharacterPool(password As String) As Integer
            Dim pool = 0
            If password.Any(Function(ch) ch >= "a"c AndAlso ch <= "z"c) Then pool += 26
            If password.Any(Function(ch) ch >= "A"c AndAlso ch <= "Z"c) Then pool += 26
            If password.Any(Function(ch) ch >= "0"c AndAlso ch <= "9"c) Then pool += 10
            If password.Any(Function(ch) ch >= "!"c AndAlso ch <= "~"c AndAlso Not Char.IsLetterOrDigit(ch)) Then pool += 33
            If password.Any(Function(ch) Char.IsWhiteSpace(ch)) Then pool += 1
            If password.Any(Function(ch) AscW(ch) > 126 AndAlso Char.IsLetter(ch)) Then pool += 32
            If password.Any(Function(ch) AscW(ch) > 126 AndAlso Not Char.IsLetterOrDigit(ch) AndAlso Not Char.IsWhiteSpace(ch)) Then pool += 16
            Return Math.Max(pool, 1)
        End Function

        Private Shared Function EstimateRawEntropy(length As Integer, poolSize As Integer) As Double
            ' A pool of 1 means no class matched, and log2(1) would be 0 anyway.
            If length <= 0 OrElse poolSize <= 1 Then
                Return 0
            End If

            ' log2 by change of base. Example: 12 characters with pool 62 give 12 × 5.954 ≈ 71.5
            ' bits.
            Return length * (Math.Log(poolSize) / Math.Log(2))
        End Function

        ''' <summary>
        ''' Maps effective bits piecewise onto 0–100: below 20 bits at half a point per bit, then
        ''' one point per bit from 10 up to 70 at 80 bits, 0.75 per bit up to 85 at 100 bits, then
        ''' 0.3 per bit capped at 100. Example: 50 bits gives 30 + 10 = 40.
        ''' </summary>
        Private Shared Function CalculateScore(result As PasswordAnalysisResult) As Integer
            If result Is Nothing OrElse result.Length = 0 Then
                Return 0
            End If

            Dim e = result.EffectiveEntropy
            Dim score As Double

            If e < 20 Then
                score = e * 0.5
            ElseIf e < 40 Then
                score = 10 + (e - 20) * 1.0
            ElseIf e < 60 Then
                score = 30 + (e - 40) * 1.0
            ElseIf e < 80 Then
                score = 50 + (e - 60) * 1.0
            ElseIf e < 100 Then
                score = 70 + (e - 80) * 0.75
            Else
                score = 85 + Math.Min(15, (e - 100) * 0.3)
            End If

            ' Very short passwords can never reach a high score, even if the composition looks complex.
            If result.Length < 8 Then
                score = Math.Min(score, 15)
            ElseIf result.Length < 10 Then
                score = Math.Min(score, 30)
            ElseIf result.Length < 12 Then
                score = Math.Min(score, 48)
            End If

            ' These caps apply after the length caps; whichever is lower wins.
            If result.IsCommonPassword Then
                score = Math.Min(score, 5)
            ElseIf result.IsCommonPasswordVariant Then
                score = Math.Min(score, 18)
            End If

            ' Passphrase floor of 55 for 24 or more characters. It runs after the caps, but the
            ' length caps cannot apply at that length and common hits are excluded, so it never
            ' overrides them.
            If result.IsPassphraseLike AndAlso
               result.Length >= 24 AndAlso
               Not result.IsCommonPassword AndAlso
               Not result.IsCommonPasswordVariant Then
                score = Math.Max(score, 55)
            End If

            ' CInt rounds to the nearest integer, with ties to even, before clamping to 0–100.
            Return Math.Max(0, Math.Min(100, CInt(score)))
        End Function

        Private Shared Function RatingForScore(score As Integer) As String
            If score < 20 Then Return "Kritisch"
            If score < 40 Then Return "Schwach"
            If score < 60 Then Return "Mäßig"
            If score < 80 Then Return "Gut"
            If score < 90 Then Return "Stark"
            Return "Sehr stark"
        End Function

        ''' <summary>
        ''' Used for both raw and effective entropy; its thresholds are independent of the score
        ''' bands.
        ''' </summary>
        Private Shared Function EntropyBand(bits As Double) As String
            If bits < 28 Then Return "sehr niedrig"
            If bits < 40 Then Return "niedrig"
            If bits < 60 Then Return "mittel"
            If bits < 80 Then Return "gut"
            If bits < 100 Then Return "hoch"
            Return "sehr hoch"
        End Function

        ''' <summary>
        ''' Known-password flags take precedence. After that the text follows effective entropy at
        ''' 30, 50, 70 and 90 bits, which are different cut points from EntropyBand.
        ''' </summary>
        Private Shared Function BuildAttackHint(result As PasswordAnalysisResult) As String
            If result.IsCommonPassword Then
                Return "Wörterbuchangriff: sehr hohe Trefferwahrscheinlichkeit."
            End If

            If result.IsCommonPasswordVariant Then
                Return "Regelbasierter Wörterbuchangriff: sehr hohe Trefferwahrscheinlichkeit."
            End If

            If result.EffectiveEntropy < 30 Then
                Return "Offline-Angriff: sehr geringer effektiver Suchraum."
            End If

            If result.EffectiveEntropy < 50 Then
                Return "Offline-Angriff: begrenzter effektiver Suchraum."
            End If

            If result.EffectiveEntropy < 70 Then
                Return "Offline-Angriff: mittlere Widerstandsfähigkeit."
            End If

            If result.EffectiveEntropy < 90 Then
                Return "Offline-Angriff: hoher effektiver Suchraum."
            End If

            Return "Offline-Angriff: sehr hoher effektiver Suchraum, sofern das Passwort wirklich zufällig gewählt wurde."
        End Function

        ''' <summary>
        ''' Reads Warnings and Score, so it must run after CalculateScore and before
        ''' AddFinalSuggestions.
        ''' </summary>
        Private Shared Function BuildSummary(result As PasswordAnalysisResult) As String
            If result.IsCommonPassword Then
                Return "Bekanntes Passwort erkannt. Länge und Sonderzeichen ändern daran nichts."
            End If

            If result.IsCommonPasswordVariant Then
                Return "Ein bekanntes Passwort wurde nur durch typische Ersetzungen oder Anhängsel verändert."
            End If

            If result.Warnings.Count = 0 Then
                Return "Keine offensichtlichen Standardmuster erkannt. Die Bewertung bleibt eine Schätzung und ersetzt keine Kenntnis über die Erzeugungsmethode."
            End If

            If result.Score >= 80 Then
                Return "Hohe Grundstärke, aber einzelne vorhersehbare Bestandteile wurden erkannt."
            End If

            If result.Score >= 60 Then
                Return "Brauchbare Grundstärke mit erkennbaren Angriffsmustern oder unnötiger Vorhersagbarkeit."
            End If

            Return "Das Passwort enthält Merkmale, die regelbasierte Passwortangriffe deutlich begünstigen."
        End Function

        Private Shared Sub AddFinalSuggestions(result As PasswordAnalysisResult)
            If result.Warnings.Count = 0 Then
                result.Suggestions.Add("Keine offensichtlichen Schwächen gefunden. Für höchste Sicherheit sollte das Passwort kryptografisch zufällig erzeugt und nur einmal verwendet werden.")
            End If

            ' The generator hint is skipped for known passwords, which already got their own
            ' suggestion.
            If result.Score < 80 AndAlso Not result.IsCommonPassword AndAlso Not result.IsCommonPasswordVariant Then
                result.Suggestions.Add("Ein Heimdall-Zufallspasswort oder eine zufällig erzeugte Passphrase vermeidet die meisten erkannten Muster automatisch.")
            End If

            ' Only for 16 or more characters with no dictionary words and no detected patterns; a
            ' warning from length or composition alone does not block it.
            If result.Length >= 16 AndAlso result.DictionaryMatches.Count = 0 AndAlso result.DetectedPatterns.Count = 0 Then
                result.Suggestions.Add("Länge und Struktur zeigen keine offensichtliche Vorhersagbarkeit.")
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the list in place, keeping first occurrences in order, so the result object
        ''' keeps its own list instance.
        ''' </summary>
        Private Shared Sub Deduplicate(list As List(Of String))
            If list Is Nothing OrElse list.Count <= 1 Then
                Return
            End If

            Dim deduplicated = list.Distinct(StringComparer.Ordinal).ToList()
            list.Clear()
            list.AddRange(deduplicated)
        End Sub

        ''' <summary>
        ''' None means no hit; Exact means the non-leet lookup form is listed; TransformedVariant
        ''' means a stripped or de-leeted candidate is listed.
        ''' </summary>
        Private Enum CommonMatchKind
            None
            Exact
            TransformedVariant
        End Enum

    End Class

End Namespace
