' Plain data holders describing a profile and its vaults, each vault with a kind, ID, link state,
' local file and whether an online copy is involved. String properties start empty and Vaults
' starts as an empty list, so readers need no null checks unless a caller assigns Nothing.
Namespace Services
Public NotInheritable Class ProfilePasswordChangeVaultInventoryItem
    Public Property Kind As ProfilePasswordChangeVaultKind
    Public Property DisplayName As String = String.Empty
    Public Property VaultId As String = String.Empty
    Public Property IsLinked As Boolean
    Public Property LocalFilePath As String = String.Empty
    Public Property OnlineRequired As Boolean
    Public Property OnlineFileName As String = String.Empty
End Class

Public NotInheritable Class ProfilePasswordChangeInventory
    Public Property ProfilePath As String = String.Empty
    Public Property ProfileId As String = String.Empty
    Public Property ProfileName As String = String.Empty
    Public Property Vaults As New List(Of ProfilePasswordChangeVaultInventoryItem)()
End Class
End Namespace
