' Pairs a button caption with the dialog result it reports. Options normalization drops
' definitions with a blank caption or a None result.
Namespace Dialogs
    Public NotInheritable Class HeimdallDialogButtonDefinition
        Public Property Caption As String = String.Empty
        Public Property Result As HeimdallDialogResult = HeimdallDialogResult.None

        Public Sub New()
        End Sub

        Public Sub New(caption As String, result As HeimdallDialogResult)
            Me.Caption = caption
            Me.Result = result
        End Sub
    End Class
End Namespace
