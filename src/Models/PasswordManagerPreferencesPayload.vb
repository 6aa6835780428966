Namespace Models

''' <summary>
''' Adds clipboard erase and hiding of sensitive fields to the undo and unload options, all on by
''' default.
''' </summary>
Public Class PasswordManagerPreferencesPayload
    Public Property DeleteUndoEnabled As Boolean = True
    ''' <summary>
    ''' Same 10 default as the notes and URL undo settings.
    ''' </summary>
    Public Property DeleteUndoSeconds As Integer = 10
    Public Property ClipboardEraseEnabled As Boolean = True
    Public Property ClipboardEraseSeconds As Integer = 30
    Public Property HideSensitiveFieldsOnEntryChange As Boolean = True
    Public Property UnloadVaultOnLeave As Boolean = True
    Public Property UnloadVaultOnLogout As Boolean = True
    Public Property UnloadVaultOnProfileChange As Boolean = True
    ''' <summary>
    ''' Sync and storage flags have no initializer, so they start False.
    ''' </summary>
    Public Property SyncOnOpen As Boolean
    Public Property SyncOnClose As Boolean
    Public Property SyncAfterSave As Boolean
    Public Property UseOnlineStorage As Boolean
    Public Property UseBackupStorage As Boolean
End Class

End Namespace
