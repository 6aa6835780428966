' Describes one stored URL item: its area and category ids next to name snapshots, a title, the
' URL, a note and timestamps.
Namespace Models

Public Class UrlItemPayload
    ''' <summary>
    ''' Each new instance gets a fresh GUID in hyphenated "D" form, with 8-4-4-4-12 hex digits.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid.ToString("D")
    Public Property ItemType As String = "Url"
    Public Property AreaId As String = String.Empty
    Public Property AreaNameSnapshot As String = String.Empty
    Public Property CategoryId As String = String.Empty
    Public Property CategoryNameSnapshot As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Url As String = String.Empty
    ''' <summary>
    ''' The note is kept as UTF-8 bytes and starts as an empty array rather than Nothing.
    ''' </summary>
    Public Property NoteUtf8 As Byte() = Array.Empty(Of Byte)()
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
End Class

End Namespace
