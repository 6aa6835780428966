' Carries one vault's preflight outcome for the local and the online side, each with a state,
' message and vault ID.
Namespace Services
Public NotInheritable Class ProfilePasswordChangeVaultPreflightResult
    Public Property Kind As ProfilePasswordChangeVaultKind
    Public Property DisplayName As String = String.Empty
    Public Property IsLinked As Boolean
    Public Property LocalState As ProfilePasswordChangeCheckState = ProfilePasswordChangeCheckState.NotRequired
    Public Property LocalMessage As String = String.Empty
    Public Property LocalVaultId As String = String.Empty
    Public Property OnlineRequired As Boolean
    Public Property OnlineState As ProfilePasswordChangeCheckState = ProfilePasswordChangeCheckState.NotRequired
    Public Property OnlineMessage As String = String.Empty
    Public Property OnlineVaultId As String = String.Empty
    Public Property RemoteDisplayPath As String = String.Empty
    ''' <summary>
    ''' An unlinked vault is always ready; a linked one needs local Ready, plus online Ready when
    ''' OnlineRequired is set. For example, a linked vault with local Ready, online required and
    ''' online still NotRequired gives False.
    ''' </summary>
    Public ReadOnly Property IsReady As Boolean
        Get
            If Not IsLinked Then Return True
            If LocalState <> ProfilePasswordChangeCheckState.Ready Then Return False
            If OnlineRequired Then Return OnlineState = ProfilePasswordChangeCheckState.Ready
            Return True
        End Get
    End Property
End Class
End Namespace
