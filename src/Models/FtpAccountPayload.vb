Namespace Models

''' <summary>
''' One entry of ProfilePayload.FtpAccounts. The profile only carries the list; no code reads its
''' members yet.
''' </summary>
Public Class FtpAccountPayload
End Class

End Namespace
