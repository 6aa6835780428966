' Records a deleted vault item by ID, type and deletion time, with a source update time starting
' at DateTime.MinValue.
Namespace Models

    Public Class VaultItemTombstonePayload

        Public Property Id() As String = Guid.NewGuid().ToString("D")

        ''' <summary>
        ''' The type label defaults to "PasswordManager".
        ''' </summary>
        Public Property ItemType() As String = "PasswordManager"

        Public Property DeletedAtUtc() As DateTime = DateTime.UtcNow

        Public Property SourceUpdatedAtUtc() As DateTime = DateTime.MinValue

    End Class

End Namespace
