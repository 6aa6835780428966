' Clears the URL vault's delete history (its tombstones) after a confirmation dialog, either in
' the local vault file only or jointly with the online vault, depending on the stored preference.
' CleanupDeleteHistoryAsync checks that a vault is loaded and that tombstones exist, then hands
' off to one of two paths. Each path asks for confirmation with "No" as both default and cancel
' result, calls a maintenance or sync service, and on success reloads the vault through
' ReloadVaultAfterOnlineSync. Password and root-secret byte arrays are passed to SecureZeroSafe in
' Finally blocks. A small option class pairs an area id with a display name.
Imports System.Globalization
Imports System.Windows
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class UrlView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' This is the entry point, and it reports problems through a status message or an information
    ''' dialog instead of throwing when there is nothing to clean.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryAsync() As Task
        If Not _isReady OrElse _currentVault Is Nothing Then
            SetStatus("Kein geladener URL-Tresor für die Bereinigung vorhanden.")
            Return
        End If

        If _tombstones.Count = 0 Then
            HeimdallDialogService.ShowInformation("Löschhistorie bereinigen", "Die Löschhistorie ist bereits leer.", Nothing, 0)
            Return
        End If

        ' Missing preferences count as local-only, so the online path runs only when preferences
        ' exist and enable online storage.
        If If(_preferences Is Nothing, False, _preferences.UseOnlineStorage) Then
            Await CleanupDeleteHistoryWithOnlineAsync()
            Return
        End If

        Await CleanupDeleteHistoryLocalOnlyAsync()
    End Function

    Private Async Function CleanupDeleteHistoryLocalOnlyAsync() As Task
        Dim decision = HeimdallDialogService.Show(New HeimdallDialogOptions With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie bereinigen",
            .Message = $"Die Löschhistorie enthält {_tombstones.Count.ToString(CultureInfo.InvariantCulture)} gelöschte URL-Einträge. Vor der lokalen Bereinigung wird automatisch eine Sicherung angelegt.",
            .Details = "Alte Tresorkopien aus der Zeit vor dieser Bereinigung sollten nicht mehr als automatische Synchronisierungsgrundlage verwendet werden.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Löschhistorie bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620
        })

        ' A null decision or any result other than Yes leaves the vault untouched, and closing the
        ' dialog maps to No.
        If decision Is Nothing OrElse decision.Result <> HeimdallDialogResult.Yes Then
            Return
        End If

        ' The bytes are obtained before Try so that Finally zeroes them even if the service call
        ' throws.
        Dim passwordBytes() As Byte = Core.SessionManager.GetDefaultFilePasswordBytes()
        Try
            Dim result = Await UrlVaultMaintenanceService.CleanupLocalTombstonesAsync(_vaultFilePath, passwordBytes)
            If result Is Nothing OrElse Not result.Success Then
                SetStatus($"Löschhistorie konnte nicht bereinigt werden: {If(result?.Message, "Kein Ergebnis.")}")
                Return
            End If

            ' A local-only cleanup makes the local vault differ from the online copy, so it is
            ' flagged as unsynced before the reload.
            _hasUnsyncedOnlineChanges = True
            ReloadVaultAfterOnlineSync(result.Message)
        Finally
            SecureZeroSafe(passwordBytes)
        End Try
    End Function

    Private Async Function CleanupDeleteHistoryWithOnlineAsync() As Task
        Dim decision = HeimdallDialogService.Show(New HeimdallDialogOptions With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie lokal und online bereinigen",
            .Message = "Die Löschhistorie wird gemeinsam im lokalen und im Online-URL-Tresor bereinigt.",
            .Details = "Vor der Bereinigung wird eine lokale Sicherung erstellt. Bei unterschiedlichen Tresor-IDs wird nichts verändert.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Lokal und online bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620
        })

        If decision Is Nothing OrElse decision.Result <> HeimdallDialogResult.Yes Then
            Return
        End If

        ' These are declared outside Try so Finally can zero whatever buffers were obtained; they
        ' may still be Nothing if an earlier step returned.
        Dim profileRootSecret As Byte() = Nothing
        Dim filePasswordBytes As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing
        Dim profileError As String = Nothing

        Try
            profileRootSecret = Core.SessionManager.GetRootSecretCopy()
            If Not ProfileFileService.LoadPayloadWithRootSecret(Core.SessionManager.CurrentProfilePath, profileRootSecret, profilePayload, profileError) Then
                SetStatus($"Löschhistorie konnte nicht vorbereitet werden: {profileError}")
                Return
            End If

            ' Storage settings and the online file name come from the profile payload just loaded
            ' with the root secret, not from in-memory view state.
            Dim storageSettings = CloneStorageSettings(profilePayload.Storage)
            Dim vaultFileName As String = GetConfiguredOnlineVaultFileName(profilePayload.Urls)
            filePasswordBytes = Core.SessionManager.GetDefaultFilePasswordBytes()

            ' The flag is set and the UI refreshed before the await so actions reflect the running
            ' operation; Finally clears it on every exit, including early returns and exceptions.
            _isSyncRunning = True
            UpdateActionState()

            Dim result = Await UrlVaultOnlineSyncService.CleanupTombstonesOnlineAsync(storageSettings, vaultFileName, _vaultFilePath, filePasswordBytes)

            If result Is Nothing OrElse Not result.Success Then
                SetStatus($"Löschhistorie konnte nicht bereinigt werden: {If(result?.Message, "Kein Ergebnis.")}")
                Return
            End If

            ' After a joint cleanup the local and online vaults match, so the unsynced flag is
            ' cleared, unlike on the local-only path.
            _hasUnsyncedOnlineChanges = False
            ReloadVaultAfterOnlineSync(result.Message)

        Finally
            _isSyncRunning = False
            UpdateActionState()
            SecureZeroSafe(profileRootSecret)
            SecureZeroSafe(filePasswordBytes)
        End Try
    End Function

End Class

''' <summary>
''' This is an immutable list item in which null arguments become empty strings and ToString returns
''' the name, so controls that display items by ToString show the area name.
''' </summary>
Public NotInheritable Class UrlAreaFilterOption

    Private _AreaId As String
    Private _Name As String

    Public Sub New(ByVal areaId As String, ByVal name As String)
        _AreaId = If(areaId, String.Empty)
        _Name = If(name, String.Empty)
    End Sub

    Public ReadOnly Property AreaId As String
        Get
            Return _AreaId
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
