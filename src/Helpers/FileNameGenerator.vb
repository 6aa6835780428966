' Builds a random file name from an alphanumeric alphabet, using bytes from the cryptographic
' random generator, and appends an extension.
Imports System.Security.Cryptography
Imports System.Text

Namespace Helpers
Public Class FileNameGenerator

    Const _chars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

    Public Shared Function CreateRandomFileName(
        Optional length As Integer = 16,
        Optional extension As String = ".hcf3"
    ) As String

        If length <= 0 Then
            Throw New ArgumentException("length muss größer als 0 sein.")
        End If

        Dim randomBytes(length - 1) As Byte

        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(randomBytes)
        End Using

        Dim sb As New StringBuilder(length)

        For Each byteValue In randomBytes
            ' Each byte is reduced modulo the 62-character alphabet: byte 200 gives 200 Mod 62 =
            ' 14, which is "o".
            sb.Append(_chars(byteValue Mod _chars.Length))
        Next

        ' The extension is appended unchanged, so it must include its own dot; passing Nothing
        ' yields the bare name.
        Return sb.ToString() & extension
    End Function

End Class
End Namespace
