' Clears the vault's delete history (its tombstones) after the user confirms in a warning dialog.
' The profile's online-storage preference decides whether only the local file is cleaned or the
' local file and the online copy are cleaned together. Both paths get key material from
' SessionManager, pass the vault file path to a maintenance service, and on success reload the
' vault with the service's message. Sensitive byte arrays are wiped in Finally blocks, so this
' also happens on early returns and exceptions. The local path marks the vault as having unsynced
' online changes, while the online path clears that mark.
Option Strict On

Imports System.Globalization
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports WPFLernenUI.Heimdall.Converters
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Dialogs
Imports WPFLernenUI.Heimdall.Help
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class PasswordManagerView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Entry point. A vault must be ready and loaded, and there must be at least one tombstone,
    ''' before a confirmation dialog appears.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryAsync() As Task
        If Not _isReady OrElse _currentVault Is Nothing Then
            SetStatus("Kein geladener Passworttresor für die Bereinigung vorhanden.")
            Return
        End If

        ' An empty history ends here with an information dialog, so neither path's dialog, key
        ' lookups or file access run.
        If _tombstones.Count = 0 Then
            HeimdallDialogService.ShowInformation("Löschhistorie bereinigen", "Die Löschhistorie ist bereits leer.", Nothing, 0)
            Return
        End If

        ' When _preferences is Nothing, the local-only path is used, the same as when online
        ' storage is switched off.
        If _preferences IsNot Nothing AndAlso _preferences.UseOnlineStorage Then
            Await CleanupDeleteHistoryWithOnlineAsync()
            Return
        End If

        Await CleanupDeleteHistoryLocalOnlyAsync()
    End Function

    ''' <summary>
    ''' Local cleanup: confirm, fetch the profile default password, let
    ''' PasswordVaultMaintenanceService rewrite the vault file, then reload it.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryLocalOnlyAsync() As Task
        Dim dialogOptions As New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie bereinigen",
            .Message = "Die Löschhistorie enthält " & _tombstones.Count.ToString(CultureInfo.InvariantCulture) & " gelöschte Einträge." & Environment.NewLine & Environment.NewLine &
                "Diese Bereinigung betrifft nur die lokale Tresordatei, weil Online-Synchronisierung für diesen Passworttresor nicht aktiv ist." & Environment.NewLine & Environment.NewLine &
                "Vor der Bereinigung wird automatisch eine Sicherung der lokalen Vault-Datei erstellt.",
            .Details = "Alte Kopien dieser Tresordatei, die vor der Bereinigung erstellt wurden, sollten nicht mehr automatisch als Synchronisierungsgrundlage verwendet werden.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Löschhistorie bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620,
            .MaxDialogWidth = 840
        }

        Dim dialogResult As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)
        ' Only an explicit Yes continues. A null response or any other result counts as
        ' cancellation, and this happens before any key material is fetched.
        If dialogResult Is Nothing OrElse dialogResult.Result <> HeimdallDialogResult.Yes Then
            SetStatus("Löschhistorie-Bereinigung abgebrochen. Keine Datei wurde verändert.")
            Return
        End If

        ' Declared outside the Try so the Finally block can wipe it, even if the fetch below
        ' throws and leaves it Nothing.
        Dim defaultPasswordBytes As Byte() = Nothing

        Try
            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            ' An empty array is treated the same as a missing password.
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            SetStatus("Löschhistorie wird lokal bereinigt …")
            Dim maintenanceResult As PasswordVaultMaintenanceResult = Await PasswordVaultMaintenanceService.CleanupLocalTombstonesAsync(_vaultFilePath, defaultPasswordBytes)
            If maintenanceResult Is Nothing Then
                SetStatus("Löschhistorie-Bereinigung ohne Ergebnis beendet.")
                Return
            End If

            ' Service failures are shown as a status message and nothing is reloaded, so the
            ' in-memory vault keeps its current state.
            If Not maintenanceResult.Success Then
                SetStatus("Löschhistorie konnte nicht bereinigt werden: " & maintenanceResult.Message)
                Return
            End If

            ' Only the local file was cleaned, so the vault is flagged as having unsynced online
            ' changes and the sync-on-close marker is reset to False.
            _hasUnsyncedOnlineChanges = True
            _syncOnCloseAttempted = False

            ' Reloads from the rewritten file so the view no longer holds the removed tombstones.
            ReloadVaultAfterOnlineSync(maintenanceResult.Message)
        Catch ex As Exception
            ' Exceptions are turned into a status message and not rethrown, because callers await
            ' this without handling errors.
            SetStatus("Löschhistorie konnte nicht bereinigt werden: " & ex.Message)
        Finally
            SecureZeroSafe(defaultPasswordBytes)
        End Try
    End Function

    ''' <summary>
    ''' Online cleanup. It needs a complete online storage setup and an online vault file name, and
    ''' it runs as one service call that covers both the local file and the online copy.
    ''' </summary>
    Private Async Function CleanupDeleteHistoryWithOnlineAsync() As Task
        Dim dialogOptions As New HeimdallDialogOptions() With {
            .Owner = Window.GetWindow(Me),
            .Title = "Löschhistorie bereinigen",
            .Message = "Die Löschhistorie enthält " & _tombstones.Count.ToString(CultureInfo.InvariantCulture) & " gelöschte Einträge." & Environment.NewLine & Environment.NewLine &
                "Da Online-Synchronisierung für diesen Passworttresor aktiv ist, wird die Bereinigung nur durchgeführt, wenn der Online-Speicher erreichbar ist." & Environment.NewLine & Environment.NewLine &
                "Vor der Bereinigung wird automatisch eine Sicherung der lokalen Vault-Datei erstellt.",
            .Details = "Heimdall synchronisiert zuerst den lokalen und den Online-Stand im RAM. Danach wird die Löschhistorie lokal und online gemeinsam bereinigt.",
            .DialogType = HeimdallDialogType.Warning,
            .CustomButtons = New List(Of HeimdallDialogButtonDefinition) From {
                New HeimdallDialogButtonDefinition("Löschhistorie bereinigen", HeimdallDialogResult.Yes),
                New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
            },
            .DefaultResult = HeimdallDialogResult.No,
            .CancelResult = HeimdallDialogResult.No,
            .MinDialogWidth = 620,
            .MaxDialogWidth = 840
        }

        Dim dialogResult As HeimdallDialogResponse = HeimdallDialogService.Show(dialogOptions)
        If dialogResult Is Nothing OrElse dialogResult.Result <> HeimdallDialogResult.Yes Then
            SetStatus("Löschhistorie-Bereinigung abgebrochen. Keine Datei wurde verändert.")
            Return
        End If

        ' All four locals are declared before the Try so the Finally block can zero both byte
        ' arrays on every exit.
        Dim rootSecret As Byte() = Nothing
        Dim defaultPasswordBytes As Byte() = Nothing
        Dim payload As ProfilePayload = Nothing
        Dim payloadError As String = Nothing

        Try
            ' Uses a copy of the root secret, which is only needed to decrypt the profile payload
            ' and is zeroed in Finally.
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Schlüssel ist nicht verfügbar.")
                Return
            End If

            ' When this returns False, payloadError supplies the status text.
            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, payload, payloadError) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: " & payloadError)
                Return
            End If

            ' Storage settings and password-manager settings are both required: the first gives
            ' the online connection, the second the online file name.
            If payload Is Nothing OrElse payload.Storage Is Nothing OrElse payload.PasswordManager Is Nothing Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Speichereinstellungen fehlen.")
                Return
            End If

            ' The service receives a clone instead of payload.Storage itself.
            Dim storage As StorageSettings = CloneStorageSettings(payload.Storage)

            ' An incomplete setup stops the cleanup without touching any file. The warning
            ' explains that cleaning only locally could let old copies bring deleted entries back.
            If Not HasOnlineStorageConfigured(storage) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Online-Speicher ist nicht vollständig eingerichtet.")

                HeimdallDialogService.ShowWarning(
                    "Online-Speicher nicht erreichbar",
                    "Die Löschhistorie kann derzeit nicht bereinigt werden, weil der Online-Speicher nicht vollständig eingerichtet oder erreichbar ist." & Environment.NewLine & Environment.NewLine &
                    "Damit gelöschte Einträge nicht durch alte Tresorkopien wiederhergestellt werden, muss die Bereinigung bei aktiver Online-Synchronisierung lokal und online gemeinsam erfolgen.",
                    Nothing)

                Return
            End If

            Dim onlineFileName As String = GetConfiguredOnlineVaultFileName(payload.PasswordManager)
            If String.IsNullOrWhiteSpace(onlineFileName) Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Online-Dateiname fehlt.")
                Return
            End If

            ' The default password is fetched last, after all profile checks have passed, so it is
            ' held for as short a time as possible.
            defaultPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If defaultPasswordBytes Is Nothing OrElse defaultPasswordBytes.Length = 0 Then
                SetStatus("Löschhistorie kann nicht bereinigt werden: Profil-Standardpasswort ist nicht verfügbar.")
                Return
            End If

            SetStatus("Löschhistorie wird lokal und online bereinigt …")
            ' The flag stays set for the whole awaited call so UpdateSaveStateVisual can show the
            ' work in progress. Finally resets it in every case.
            _isInitialOnlinePrepareRunning = True
            UpdateSaveStateVisual()

            Dim maintenanceResult As PasswordVaultMaintenanceResult = Await PasswordVaultOnlineSyncService.CleanupTombstonesOnlineAsync(
                storage,
                onlineFileName,
                _vaultFilePath,
                defaultPasswordBytes)

            If maintenanceResult Is Nothing Then
                SetStatus("Löschhistorie-Bereinigung ohne Ergebnis beendet.")
                Return
            End If

            If Not maintenanceResult.Success Then
                SetStatus("Löschhistorie konnte nicht bereinigt werden: " & maintenanceResult.Message)
                Return
            End If

            ' Both sides were cleaned together, so nothing is left unsynced. The profile, local
            ' path and online file name are remembered as the sync target.
            _hasUnsyncedOnlineChanges = False
            RememberSyncTarget(SessionManager.CurrentProfilePath, _vaultFilePath, onlineFileName)

            ReloadVaultAfterOnlineSync(maintenanceResult.Message)
        Catch ex As Exception
            SetStatus("Löschhistorie konnte nicht bereinigt werden: " & ex.Message)
        Finally
            ' The flag is cleared before the visual refresh so the refresh sees the finished
            ' state.
            _isInitialOnlinePrepareRunning = False
            UpdateSaveStateVisual()
            SecureZeroSafe(rootSecret)
            SecureZeroSafe(defaultPasswordBytes)
        End Try
    End Function

End Class
