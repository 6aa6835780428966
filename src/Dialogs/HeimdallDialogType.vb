Namespace Dialogs
    ''' <summary>
    ''' NotesView's unsaved-changes prompt uses Question; Error is bracketed because it is a
    ''' keyword.
    ''' </summary>
    Public Enum HeimdallDialogType
        Information
        Success
        Warning
        [Error]
        Question
    End Enum
End Namespace
