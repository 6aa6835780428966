' A plain data record for one operation log row, and a mapping from status words or icon file
' names to the brush used to draw them.
Imports System.Windows.Media

Public Class OperationLogEntry
    Public Property Timestamp As DateTime
    Public Property OperationType As String
    Public Property Name As String
    Public Property FilePath As String
    Public Property PasswordFilePath As String
    Public Property Size As String
    Public Property KdfStatus As String
    Public Property Success As Boolean
    Public Property Icon As String
    Public Property ErrorMessage As String

End Class

Public NotInheritable Class OperationLogStatusStyle
    Private Sub New()
    End Sub

    Public Shared Function ToBrush(value As String) As SolidColorBrush
        ' Matching ignores case and surrounding spaces, and Nothing counts as empty text, which
        ' falls to the default brush.
        Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
            ' The same mapping also colors the two listed icon file names, which are placed in the
            ' success and failure groups.
            Case "erfolgreich", "fertig", "komplett", "ok", "entsperrt", "entschlüsselt", "neu", "hinzugefügt", "repariert", "gefunden", "bereit", "fortgesetzt", "op-add.svg"
                ' A new brush is created on every call, so callers may change the returned brush
                ' without affecting other rows.
                Return New SolidColorBrush(Color.FromArgb(&HFF, &H65, &HC8, &H82))
            Case "fehler", "abgebrochen", "ungültig", "kein passwort", "nicht repariert", "entfernt", "file-times.svg"
                Return New SolidColorBrush(Color.FromArgb(&HFF, &HFF, &H6B, &H6B))
            Case "gesperrt", "pausiert"
                Return New SolidColorBrush(Color.FromArgb(&HFF, &HFF, &HC5, &H7B))
            Case "eintrag entfernen"
                Return New SolidColorBrush(Color.FromArgb(&HFF, &H8B, &HA4, &HD6))
            Case "berechne sha-256..."
                Return New SolidColorBrush(Color.FromArgb(&HFF, &H8B, &HA4, &HD6))
            Case Else
                Return New SolidColorBrush(Color.FromArgb(&HFF, &HDB, &HE7, &HF7))
        End Select
    End Function

End Class
