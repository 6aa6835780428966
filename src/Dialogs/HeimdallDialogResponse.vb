Namespace Dialogs

    ''' <summary>
    ''' Ergebnisobjekt des Dialogdienstes. Der innere Dialog kennt weiterhin nur das
    ''' Heimdall-Result, aber der Aufrufer bekommt zusätzlich Informationen darüber,
    ''' ob der Dialog durch Countdown beendet und ob die optionale Checkbox gesetzt wurde.
    ''' </summary>
    Public NotInheritable Class HeimdallDialogResponse
        ''' <summary>
        ''' Stays None unless the dialog sets a result.
        ''' </summary>
        Public Property Result As HeimdallDialogResult = HeimdallDialogResult.None
        Public Property DoNotAskAgain As Boolean
        Public Property WasTimedOut As Boolean
    End Class

End Namespace
