' Routes each Heimdall dialog request through one static entry point that accepts an options
' object from any thread and shows a modal HeimdallDialogWindow on the UI thread. The typed
' helpers fill HeimdallDialogOptions and pass them to Show. Show marshals to the application
' dispatcher when needed and then calls ShowCore. ShowCore normalizes the options, picks an owner
' through ResolveOwner and IsUsableOwner, blocks on ShowDialog and returns the window's Response.
' The class holds no state, and every call builds a new window.
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading

Namespace Dialogs

    ''' <summary>
    ''' Zentraler Einstiegspunkt für alle Heimdall-Dialoge.
    ''' Der Service kann aus beliebigen Threads aufgerufen werden; die eigentliche
    ''' Dialoginstanziierung erfolgt immer auf dem UI-Thread.
    ''' </summary>
    Public NotInheritable Class HeimdallDialogService

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since all members are
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every helper below goes through this method. It returns the full response with the
        ''' timeout and checkbox flags, whereas the helpers keep only Result.
        ''' </summary>
        Public Shared Function Show(options As HeimdallDialogOptions) As HeimdallDialogResponse
            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            Dim currentApp = Application.Current
            ' WPF windows belong to the thread that creates them, so a caller on a worker thread
            ' must have the dialog built on the dispatcher thread. Without an Application object,
            ' ShowCore runs directly on the calling thread.
            If currentApp IsNot Nothing AndAlso Not currentApp.Dispatcher.CheckAccess() Then
                Dim response As HeimdallDialogResponse = Nothing
                ' Dispatcher.Invoke is synchronous, so the caller blocks until the modal dialog
                ' closes and the closure has written response before it is returned.
                currentApp.Dispatcher.Invoke(Sub()
                                                 response = ShowCore(options)
                                             End Sub)
                Return response
            End If

            Return ShowCore(options)
        End Function

        Public Shared Function ShowInformation(title As String,
                                               message As String,
                                               Optional details As String = Nothing,
                                               Optional countdownSeconds As Integer = 0) As HeimdallDialogResult
            ' Example: countdownSeconds 5 gives CountdownAction CloseDialog with TimeoutResult OK,
            ' while the default 0 or any negative value gives CountdownAction None. Only Result is
            ' returned, so callers of this helper cannot see WasTimedOut.
            Return Show(New HeimdallDialogOptions() With {
                .Title = title,
                .Message = message,
                .Details = details,
                .DialogType = HeimdallDialogType.Information,
                .Buttons = HeimdallDialogButtons.OK,
                .CountdownSeconds = countdownSeconds,
                .CountdownAction = If(countdownSeconds > 0, HeimdallDialogCountdownAction.CloseDialog, HeimdallDialogCountdownAction.None),
                .TimeoutResult = HeimdallDialogResult.OK
            }).Result
        End Function

        Public Shared Function ShowSuccess(title As String,
                                           message As String,
                                           Optional details As String = Nothing,
                                           Optional countdownSeconds As Integer = 0) As HeimdallDialogResult
            ' This uses the same countdown mapping as ShowInformation and differs only in
            ' DialogType Success.
            Return Show(New HeimdallDialogOptions() With {
                .Title = title,
                .Message = message,
                .Details = details,
                .DialogType = HeimdallDialogType.Success,
                .Buttons = HeimdallDialogButtons.OK,
                .CountdownSeconds = countdownSeconds,
                .CountdownAction = If(countdownSeconds > 0, HeimdallDialogCountdownAction.CloseDialog, HeimdallDialogCountdownAction.None),
                .TimeoutResult = HeimdallDialogResult.OK
            }).Result
        End Function

        Public Shared Function ShowWarning(title As String,
                                           message As String,
                                           Optional details As String = Nothing) As HeimdallDialogResult
            ' The warning and error helpers set no countdown fields, so those keep whatever
            ' HeimdallDialogOptions starts them with.
            Return Show(New HeimdallDialogOptions() With {
                .Title = title,
                .Message = message,
                .Details = details,
                .DialogType = HeimdallDialogType.Warning,
                .Buttons = HeimdallDialogButtons.OK
            }).Result
        End Function

        Public Shared Function ShowError(title As String,
                                         message As String,
                                         Optional details As String = Nothing) As HeimdallDialogResult
            Return Show(New HeimdallDialogOptions() With {
                .Title = title,
                .Message = message,
                .Details = details,
                .DialogType = HeimdallDialogType.Error,
                .Buttons = HeimdallDialogButtons.OK
            }).Result
        End Function

        Public Shared Function ShowQuestion(title As String,
                                            message As String,
                                            Optional buttons As HeimdallDialogButtons = HeimdallDialogButtons.YesNo,
                                            Optional details As String = Nothing,
                                            Optional isDestructive As Boolean = False) As HeimdallDialogResult
            ' The default buttons are YesNo, and isDestructive is passed through as
            ' IsDestructiveAction.
            Return Show(New HeimdallDialogOptions() With {
                .Title = title,
                .Message = message,
                .Details = details,
                .DialogType = HeimdallDialogType.Question,
                .Buttons = buttons,
                .IsDestructiveAction = isDestructive
            }).Result
        End Function

        ''' <summary>
        ''' Zeigt den Konflikt zwischen lokaler Datei und Online-Tresor mit gleichem Dateinamen.
        ''' Die Auswahl ist bewusst wertneutral: Änderungen werden nur bei Bestätigung übernommen.
        ''' </summary>
        Public Shared Function ShowVaultIdConflict(Optional owner As Window = Nothing,
                                                   Optional fileName As String = Nothing,
                                                   Optional localVaultId As String = Nothing,
                                                   Optional onlineVaultId As String = Nothing) As Boolean
            ' The two custom buttons map to Yes and No, and the options name No as both the
            ' default and the cancel result, so the choice that changes nothing is the fallback.
            Dim options As New HeimdallDialogOptions() With {
                .Owner = owner,
                .Title = "VaultId-Konflikt",
                .Message = "Es wurde online ein Tresor mit demselben Dateinamen gefunden, aber die interne VaultId unterscheidet sich von der lokalen Datei." & Environment.NewLine & Environment.NewLine &
                            "Das bedeutet: Beide Dateien heißen gleich, sind aber technisch unterschiedliche Tresore." & Environment.NewLine & Environment.NewLine &
                            "Heimdall synchronisiert diese Dateien nicht automatisch, damit keine Daten aus unterschiedlichen Tresoren vermischt werden." & Environment.NewLine & Environment.NewLine &
                            "Sie können den Online-Tresor lokal übernehmen. Dabei wird die lokale Datei später vorher gesichert.",
                .DialogType = HeimdallDialogType.Warning,
                .CustomButtons = New System.Collections.Generic.List(Of HeimdallDialogButtonDefinition) From {
                    New HeimdallDialogButtonDefinition("Online-Tresor lokal übernehmen", HeimdallDialogResult.Yes),
                    New HeimdallDialogButtonDefinition("Nichts ändern", HeimdallDialogResult.No)
                },
                .DefaultResult = HeimdallDialogResult.No,
                .CancelResult = HeimdallDialogResult.No,
                .Details = BuildVaultIdConflictDetails(fileName, localVaultId, onlineVaultId),
                .ShowCopyDetailsButton = True,
                .MinDialogWidth = 620,
                .MaxDialogWidth = 840
            }

            ' Only a Yes result returns True. No, None or any other result returns False, so the
            ' caller adopts the online vault only on explicit confirmation.
            Return Show(options).Result = HeimdallDialogResult.Yes
        End Function

        ''' <summary>
        ''' Builds one line per non-blank argument in a fixed order, skipping blank or Nothing
        ''' values, and Trim removes the trailing line break. Example: fileName "a.hpv" with both
        ''' ids blank yields just "Datei: a.hpv", and all three blank yields an empty string.
        ''' </summary>
        Private Shared Function BuildVaultIdConflictDetails(fileName As String,
                                                            localVaultId As String,
                                                            onlineVaultId As String) As String
            Dim details As New StringBuilder()
            If Not String.IsNullOrWhiteSpace(fileName) Then details.AppendLine("Datei: " & fileName)
            If Not String.IsNullOrWhiteSpace(localVaultId) Then details.AppendLine("Lokale VaultId: " & localVaultId)
            If Not String.IsNullOrWhiteSpace(onlineVaultId) Then details.AppendLine("Online-VaultId: " & onlineVaultId)
            Return details.ToString().Trim()
        End Function

        Private Shared Function ShowCore(options As HeimdallDialogOptions) As HeimdallDialogResponse
            options.Normalize()
            Dim dialog As New HeimdallDialogWindow(options)
            Dim owner = ResolveOwner(options.Owner)
            ' A window cannot own itself, so the dialog is excluded. With no usable owner, the
            ' dialog centers on the screen instead of on an owner.
            If owner IsNot Nothing AndAlso Not Object.ReferenceEquals(owner, dialog) Then
                dialog.Owner = owner
                dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            Else
                dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
            End If

            ' ShowDialog blocks until the window closes, so Response is read only after the dialog
            ' has ended.
            dialog.ShowDialog()
            Return dialog.Response
        End Function

        ''' <summary>
        ''' Chooses the owner in priority order: the explicit owner if usable, then the first usable
        ''' active window, then the main window, then the first usable window of any kind. It
        ''' returns Nothing when there is no Application or no window qualifies.
        ''' </summary>
        Private Shared Function ResolveOwner(explicitOwner As Window) As Window
            If IsUsableOwner(explicitOwner) Then Return explicitOwner

            Dim currentApp = Application.Current
            ' Without an Application object there are no windows to search.
            If currentApp Is Nothing Then Return Nothing

            For Each existingWindow As Window In currentApp.Windows
                If existingWindow.IsActive AndAlso IsUsableOwner(existingWindow) Then
                    Return existingWindow
                End If
            Next

            ' MainWindow is checked after the active windows, so a focused secondary window wins
            ' over the main window.
            If IsUsableOwner(currentApp.MainWindow) Then Return currentApp.MainWindow

            ' As a last resort, any loaded, visible window is taken, in the order of the
            ' application's window collection.
            For Each existingWindow As Window In currentApp.Windows
                If IsUsableOwner(existingWindow) Then Return existingWindow
            Next

            Return Nothing
        End Function

        Private Shared Function IsUsableOwner(candidateWindow As Window) As Boolean
            ' A window is usable only when it exists, has been loaded and is Visible, so hidden,
            ' collapsed or not yet loaded windows are never chosen as owner.
            Return candidateWindow IsNot Nothing AndAlso candidateWindow.IsLoaded AndAlso candidateWindow.Visibility = Visibility.Visible
        End Function

    End Class

End Namespace
