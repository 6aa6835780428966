' Builds the German text lines of per-entry operation log blocks and supplies fixed wording for
' KDF and status values, so the two fields are worded the same everywhere. A full block starts
' with a header, followed by output, size, KDF and status lines. The update variant repeats only
' the KDF and status lines, for when those change after the entry was first written.
Namespace Helpers
Public NotInheritable Class OperationLogHelper
    Private Sub New()
    End Sub

    Public Shared Function BuildEntryLog(
        currentIndex As Integer,
        totalCount As Integer,
        outputPath As String,
        sizeText As String,
        kdfText As String,
        statusText As String
    ) As String
        ' Joins the lines with the platform newline into one text block; no blank line comes
        ' before it.
        Return String.Join(
            Environment.NewLine,
            BuildEntryLines(currentIndex, totalCount, outputPath, sizeText, kdfText, statusText)
        )
    End Function

    Public Shared Function BuildEntryLines(
        currentIndex As Integer,
        totalCount As Integer,
        outputPath As String,
        sizeText As String,
        kdfText As String,
        statusText As String,
        Optional addBlankLineBefore As Boolean = False
    ) As List(Of String)
        Dim lines As New List(Of String)

        If addBlankLineBefore Then
            lines.Add(String.Empty)
        End If

        ' A total of zero or less means the count is unknown: entry 2 of 5 gives "*** Eintrag 2
        ' von 5 ***", while a total of 0 gives "*** Eintrag 2 ***".
        If totalCount > 0 Then
            lines.Add($"*** Eintrag {currentIndex} von {totalCount} ***")
        Else
            lines.Add($"*** Eintrag {currentIndex} ***")
        End If

        lines.Add($"Ausgabe: {SafeText(outputPath)}")
        lines.Add($"Größe: {SafeText(sizeText)}")
        lines.Add($"KDF-Schlüssel: {SafeText(kdfText)}")
        lines.Add($"Status: {SafeText(statusText)}")

        Return lines
    End Function

    Public Shared Function BuildEntryUpdateLines(
        kdfText As String,
        statusText As String,
        Optional addBlankLineAfter As Boolean = True
    ) As List(Of String)
        Dim lines As New List(Of String) From {
            $"KDF-Schlüssel: {SafeText(kdfText)}",
            $"Status: {SafeText(statusText)}"
        }

        ' The trailing blank line is on by default and separates this block from the next entry.
        If addBlankLineAfter Then
            lines.Add(String.Empty)
        End If

        Return lines
    End Function

    Public Shared Function KdfNew() As String
        Return "neu abgeleitet"
    End Function

    Public Shared Function KdfReused() As String
        Return "wiederverwendet"
    End Function

    Public Shared Function KdfNotNeeded() As String
        Return "nicht nötig"
    End Function

    Public Shared Function KdfNotNeededLoginKey() As String
        Return "nicht nötig (Login-Schlüssel)"
    End Function

    Public Shared Function KdfNotChecked() As String
        Return "nicht geprüft"
    End Function

    Public Shared Function KdfNoKey() As String
        Return "kein Schlüssel"
    End Function

    Public Shared Function StatusOk() As String
        Return "OK"
    End Function

    Public Shared Function StatusStarted() As String
        Return "gestartet"
    End Function

    Public Shared Function StatusError(message As String) As String
        ' A blank message gives plain "Fehler"; otherwise " x " gives "Fehler - x".
        If String.IsNullOrWhiteSpace(message) Then
            Return "Fehler"
        End If

        Return "Fehler - " & message.Trim()
    End Function

    ''' <summary>
    ''' Every value passes through here, so no field line ends empty: blank or Nothing becomes "-"
    ''' and other text is trimmed.
    ''' </summary>
    Private Shared Function SafeText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If

        Return value.Trim()
    End Function

End Class
End Namespace
