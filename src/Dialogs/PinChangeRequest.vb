' Carries a PIN dialog's result: the entered credential and, when setting a PIN, the new PIN.
Namespace Dialogs
Public Class PinChangeRequest
    Public Property Credential As String
    Public Property NewPin As String
End Class
End Namespace
