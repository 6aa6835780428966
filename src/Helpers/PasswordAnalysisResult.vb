' Holds the results of one password evaluation: score, rating, character-class flags, entropy
' figures, common-password and dictionary findings, database status, and lists of patterns,
' warnings and suggestions. The string defaults are placeholder texts shown before any evaluation
' has filled the object in.
Imports System.Collections.Generic

Namespace Helpers

    Public NotInheritable Class PasswordAnalysisResult

        Public Property Score As Integer
        Public Property Rating As String = "Keine Eingabe"
        Public Property Summary As String = "Noch nicht bewertet."

        Public Property Length As Integer
        Public Property HasUppercase As Boolean
        Public Property HasLowercase As Boolean
        Public Property HasNumbers As Boolean
        Public Property HasSymbols As Boolean
        Public Property HasWhitespace As Boolean
        Public Property CharacterPoolSize As Integer

        Public Property EstimatedEntropy As Double
        Public Property EffectiveEntropy As Double
        Public Property EntropyText As String = "-"
        Public Property EffectiveEntropyText As String = "-"
        Public Property AttackTimeHint As String = "Noch nicht bewertet."

        Public Property IsCommonPassword As Boolean
        Public Property IsCommonPasswordVariant As Boolean
        ''' <summary>
        ''' Nullable, so no match can be told apart from a rank of zero.
        ''' </summary>
        Public Property CommonPasswordRank As Integer?
        Public Property CommonPasswordMatch As String = String.Empty
        Public Property IsPassphraseLike As Boolean
        Public Property DatabaseStatus As String = "Nicht geladen"
        Public Property DatabaseEntryCount As Integer

        ''' <summary>
        ''' The lists start out empty rather than Nothing, so callers can add items or enumerate
        ''' them without checking for Nothing.
        ''' </summary>
        Public Property DetectedPatterns As New List(Of String)
        Public Property DictionaryMatches As New List(Of String)
        Public Property Warnings As New List(Of String)
        Public Property Suggestions As New List(Of String)

    End Class

End Namespace
