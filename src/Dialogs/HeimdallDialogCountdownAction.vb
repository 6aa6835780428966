Namespace Dialogs
    ''' <summary>
    ''' None is 0, the value an unset field of this type holds.
    ''' </summary>
    Public Enum HeimdallDialogCountdownAction
        None
        CloseDialog
        TriggerDefaultButton
        TriggerCancelButton
    End Enum
End Namespace
