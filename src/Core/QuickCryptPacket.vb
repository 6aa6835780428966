' Plain holder for one QuickCrypt packet: mode, key id, Argon2 salt and cost settings, header,
' nonce, ciphertext and tag.
Namespace Core


Public Class QuickCryptPacket
    Public Property Mode As Byte
    Public Property KeyId As String
    Public Property Salt As Byte()
    Public Property MemoryKiB As Integer
    Public Property Iterations As Integer
    Public Property Parallelism As Integer
    Public Property Header As Byte()
    Public Property Nonce As Byte()
    Public Property Cipher As Byte()
    Public Property Tag As Byte()
End Class
End Namespace
