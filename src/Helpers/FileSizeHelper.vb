' Turns byte counts into readable text by repeatedly dividing by 1024 up to TB; whole bytes are
' printed without decimals, larger units with two decimals in the current culture's number format.
Namespace Helpers
Public Class FileSizeHelper

    Public Shared Function FormatSize(sizeInBytes As Long?) As String
        If Not sizeInBytes.HasValue Then
            ' A missing size becomes a dash, so unknown sizes still fill a column.
            Return "—"
        End If

        Return FormatSize(sizeInBytes.Value)
    End Function

    Public Shared Function FormatSize(sizeInBytes As Long) As String
        Dim size As Double = sizeInBytes

        Dim units = New String() {"Byte", "KB", "MB", "GB", "TB"}
        Dim unitIndex As Integer = 0

        ' Größere Einheiten wählen, solange Wert >= 1024
        While size >= 1024 AndAlso unitIndex < units.Length - 1
            size /= 1024
            unitIndex += 1
        End While

        If unitIndex = 0 Then
            Return $"{CLng(size)} {units(unitIndex)}"
        Else
            ' For example, 1536 bytes becomes 1.5 after one division and prints as "1,50 KB" or
            ' "1.50 KB", depending on the culture.
            Return $"{size:N2} {units(unitIndex)}"
        End If
    End Function

End Class
End Namespace
