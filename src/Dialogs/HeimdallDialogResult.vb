Namespace Dialogs
    ''' <summary>
    ''' None is 0; TryResolvePendingEditorChanges lets it fall to Case Else, which keeps the editor
    ''' open.
    ''' </summary>
    Public Enum HeimdallDialogResult
        None
        OK
        Cancel
        Yes
        No
        Retry
    End Enum
End Namespace
