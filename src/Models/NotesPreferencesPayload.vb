Namespace Models

''' <summary>
''' A new instance starts with undo on at 10 and every unload flag True.
''' </summary>
Public Class NotesPreferencesPayload
    Public Property DeleteUndoEnabled As Boolean = True
    ''' <summary>
    ''' The setter accepts any Integer, zero or negative included.
    ''' </summary>
    Public Property DeleteUndoSeconds As Integer = 10
    Public Property UnloadVaultOnLeave As Boolean = True
    Public Property UnloadVaultOnLogout As Boolean = True
    Public Property UnloadVaultOnProfileChange As Boolean = True
    ''' <summary>
    ''' Properties from here down have no initializer and start False.
    ''' </summary>
    Public Property SyncOnOpen As Boolean
    Public Property SyncOnClose As Boolean
    Public Property SyncAfterSave As Boolean
    Public Property UseOnlineStorage As Boolean
    Public Property UseBackupStorage As Boolean
End Class

End Namespace
