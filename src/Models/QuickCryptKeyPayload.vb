Namespace Models

''' <summary>
''' A stored QuickKey: 32 key bytes derived by Argon2id from the QuickKey password with the salt and
''' parameters kept beside them. Exported whole as JSON inside an HQK1 container.
''' </summary>
Public Class QuickCryptKeyPayload
    Public Property KeyId As String = Guid.NewGuid().ToString("N")
    Public Property DisplayName As String
    Public Property KeyBytes As Byte()
    Public Property PasswordSalt As Byte()
    Public Property MemoryKiB As Integer
    Public Property Iterations As Integer
    Public Property Parallelism As Integer
End Class
End Namespace
