Namespace Models

''' <summary>
''' All strings start empty; VaultId gets no generated id, unlike QuickCryptKeyPayload.KeyId.
''' </summary>
Public Class UrlSettingsPayload
    Public Property VaultId As String = String.Empty
    Public Property LocalFileName As String = String.Empty
    Public Property LocalFilePath As String = String.Empty
    Public Property OnlineFileName As String = String.Empty
End Class

End Namespace
