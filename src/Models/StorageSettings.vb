Namespace Models

''' <summary>
''' A new instance starts with empty paths and credentials, FTPS as the protocol and port 0.
''' </summary>
Public Class StorageSettings
    Public Property LocalStoragePath As String = String.Empty
    Public Property BackupStoragePath As String = String.Empty
    ''' <summary>
    ''' "FTPS", "FTP" or "SFTP".
    ''' </summary>
    Public Property OnlineProtocol As String = "FTPS"
    Public Property OnlineHost As String = String.Empty
    ''' <summary>
    ''' No initializer, so the port is 0 until it is set.
    ''' </summary>
    Public Property OnlinePort As Integer
    Public Property OnlineUserName As String = String.Empty
    ''' <summary>
    ''' Held as a plain String property, like the SSH key passphrase below.
    ''' </summary>
    Public Property OnlinePassword As String = String.Empty
    Public Property SshPrivateKeyPath As String = String.Empty
    Public Property SshPrivateKeyPassphrase As String = String.Empty
    Public Property OnlineRemotePath As String = String.Empty
End Class

End Namespace
