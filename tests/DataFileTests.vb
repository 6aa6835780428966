Imports System.IO
Imports System.Reflection.Metadata
Imports System.Reflection.PortableExecutable
Imports WPFLernenUI.Heimdall
Imports WPFLernenUI.Heimdall.Helpers
Imports Xunit

''' <summary>
''' Both tests check data files the application ships with: the passphrase wordlist and the password
''' analysis database that PasswordAnalysisHelper relies on.
''' </summary>
Public Class DataFileTests

    <Fact>
    Public Sub ShippedPassphraseWordlistPassesTheReleaseCheckWithThePinOfPasswordToolsView()
        ' The pin comes from the constant in PasswordToolsView, so the test fails if the wordlist
        ' file changes without that constant changing with it, or the other way round.
        Dim result = HeimdallPassphraseWordlistValidator.ValidateReleaseFile(
            HeimdallPassphraseWordlistValidator.GetDefaultWordlistPath(),
            ReadPassphraseWordlistPin())

        Assert.True(result.IsValid, result.BuildSummary())
        ' Validity alone is not enough: the number of distinct words must equal RequiredWordCount
        ' exactly, so duplicate lines that shrink the unique count also fail.
        Assert.Equal(HeimdallPassphraseWordlistValidator.RequiredWordCount, result.UniqueWordCount)
    End Sub

    <Fact>
    Public Sub ShippedAnalysisDataIsReadyAndFlagsCommonPasswordDictionaryWordAndKeyboardRun()
        ' The status text is the failure message, so a database that is not ready reports why.
        Assert.True(PasswordAnalysisDatabaseV1.Current.IsReady, PasswordAnalysisDatabaseV1.Current.StatusText)

        Dim common = PasswordAnalysisHelper.Analyze("passwort")
        Assert.True(common.IsCommonPassword)
        Assert.Equal("passwort", common.CommonPasswordMatch)

        Dim dictionary = PasswordAnalysisHelper.Analyze("Kupplung!84x")
        Assert.False(dictionary.IsCommonPassword)
        ' The match is reported in lower case even though the input starts with a capital letter.
        Assert.Contains("kupplung", dictionary.DictionaryMatches)

        Dim baseWords = PasswordAnalysisHelper.Analyze("Sonne-Haus 1")
        Assert.Contains("sonne", baseWords.DictionaryMatches)
        Assert.Contains("haus", baseWords.DictionaryMatches)

        Dim keyboard = PasswordAnalysisHelper.Analyze("Zm!qwertz#84")
        Assert.Contains("Tastaturmuster erkannt: qwertz", keyboard.DetectedPatterns)
    End Sub

    ' PasswordToolsView is a WPF UserControl that cannot be loaded here, so its private pin is
    ' read from the assembly's metadata.
    Private Shared Function ReadPassphraseWordlistPin() As String
        ' The assembly is opened as a PE image and read through System.Reflection.Metadata, so no
        ' WPF type is loaded or run.
        Using stream = File.OpenRead(GetType(HeimdallPassphraseWordlistValidator).Assembly.Location),
              reader As New PEReader(stream)
            Dim metadata = reader.GetMetadataReader()
            For Each typeHandle In metadata.TypeDefinitions
                Dim typeDefinition = metadata.GetTypeDefinition(typeHandle)
                If metadata.GetString(typeDefinition.Name) <> "PasswordToolsView" Then Continue For
                For Each fieldHandle In typeDefinition.GetFields()
                    Dim field = metadata.GetFieldDefinition(fieldHandle)
                    If metadata.GetString(field.Name) = "ExpectedPassphraseWordlistSha256" Then
                        ' A string constant's default value is a UTF-16 blob with no length
                        ' prefix, so reading the whole blob length in bytes yields the full
                        ' string.
                        Dim blob = metadata.GetBlobReader(metadata.GetConstant(field.GetDefaultValue()).Value)
                        Return blob.ReadUTF16(blob.Length)
                    End If
                Next
            Next
        End Using

        ' Reached only when no type with that simple name has the field; any namespace matches,
        ' and the first match wins.
        Throw New InvalidOperationException("PasswordToolsView.ExpectedPassphraseWordlistSha256 fehlt.")
    End Function

End Class
