Namespace Dialogs
    ''' <summary>
    ''' Implicit values run 0–4, so an unset field reads as OK.
    ''' </summary>
    Public Enum HeimdallDialogButtons
        OK
        OKCancel
        YesNo
        YesNoCancel
        RetryCancel
    End Enum
End Namespace
