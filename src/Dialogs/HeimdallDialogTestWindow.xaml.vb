' Provides a window of buttons that each open one preset Heimdall dialog through
' HeimdallDialogService and then report the outcome in txtLastResult via ShowResult. The first
' five handlers use the typed helpers, which return only a HeimdallDialogResult, so they wrap it
' in a new HeimdallDialogResponse. The remaining handlers call Show directly with full options to
' exercise countdowns, the destructive flag, the do-not-ask-again checkbox and hover pausing.
Imports System.Windows

Namespace Dialogs

    Public Partial Class HeimdallDialogTestWindow
        Inherits Window

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub btnInformation_Click(sender As Object, e As RoutedEventArgs)
            Dim result = HeimdallDialogService.ShowInformation(
                "Information",
                "Dies ist eine normale Heimdall-Information ohne Countdown.")
            ' Wrapping only the result leaves WasTimedOut and DoNotAskAgain at their Boolean
            ' default, so for the helper-based buttons those two fields always read False.
            ShowResult(New HeimdallDialogResponse() With {.Result = result})
        End Sub

        Private Sub btnSuccess_Click(sender As Object, e As RoutedEventArgs)
            Dim result = HeimdallDialogService.ShowSuccess(
                "Vorgang abgeschlossen",
                "Die Testaktion wurde erfolgreich abgeschlossen.")
            ShowResult(New HeimdallDialogResponse() With {.Result = result})
        End Sub

        Private Sub btnWarning_Click(sender As Object, e As RoutedEventArgs)
            Dim result = HeimdallDialogService.ShowWarning(
                "Hinweis beachten",
                "Die Verbindung ist verfügbar, reagiert aber langsamer als erwartet.")
            ShowResult(New HeimdallDialogResponse() With {.Result = result})
        End Sub

        Private Sub btnError_Click(sender As Object, e As RoutedEventArgs)
            ' The three-line details string fills the details area of an error dialog.
            Dim result = HeimdallDialogService.ShowError(
                "Datei konnte nicht geöffnet werden",
                "Beim Laden der Datei ist ein Fehler aufgetreten.",
                "Fehlercode: TEST-1001" & Environment.NewLine &
                "Pfad: D:\Heimdall\Daten\Passwortmanager.hpv" & Environment.NewLine &
                "Ursache: Authentifizierung der Nutzdaten fehlgeschlagen.")
            ShowResult(New HeimdallDialogResponse() With {.Result = result})
        End Sub

        Private Sub btnQuestion_Click(sender As Object, e As RoutedEventArgs)
            ' YesNoCancel overrides the helper's default YesNo buttons, so Cancel becomes a
            ' possible result.
            Dim result = HeimdallDialogService.ShowQuestion(
                "Änderungen übernehmen",
                "Sollen die geänderten Einstellungen gespeichert werden?",
                HeimdallDialogButtons.YesNoCancel)
            ShowResult(New HeimdallDialogResponse() With {.Result = result})
        End Sub

        Private Sub btnCountdownSuccess_Click(sender As Object, e As RoutedEventArgs)
            ' A five-second countdown closes the dialog with OK. The full response is kept so
            ' ShowResult can display the timeout flag.
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Title = "Synchronisierung abgeschlossen",
                .Message = "Die Daten wurden erfolgreich synchronisiert.",
                .DialogType = HeimdallDialogType.Success,
                .Buttons = HeimdallDialogButtons.OK,
                .CountdownSeconds = 5,
                .CountdownAction = HeimdallDialogCountdownAction.CloseDialog,
                .TimeoutResult = HeimdallDialogResult.OK
            })
            ShowResult(response)
        End Sub

        Private Sub btnCountdownCancel_Click(sender As Object, e As RoutedEventArgs)
            ' Unlike the success countdown, this preset sets no TimeoutResult, uses
            ' TriggerCancelButton as the countdown action and enables StopCountdownOnUserInput.
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Title = "Automatischer Abbruch",
                .Message = "Ohne Auswahl wird dieser Vorgang automatisch abgebrochen.",
                .DialogType = HeimdallDialogType.Warning,
                .Buttons = HeimdallDialogButtons.OKCancel,
                .CountdownSeconds = 10,
                .CountdownAction = HeimdallDialogCountdownAction.TriggerCancelButton,
                .StopCountdownOnUserInput = True
            })
            ShowResult(response)
        End Sub

        Private Sub btnDestructiveCountdown_Click(sender As Object, e As RoutedEventArgs)
            ' Pairs a Yes default, a Yes timeout result and TriggerDefaultButton with
            ' IsDestructiveAction True and no stop on input. The displayed result therefore shows
            ' how the dialog treats a countdown that would land on a destructive Yes.
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Title = "Kritische Aktion",
                .Message = "Die Sicherheitsregel verhindert, dass der Countdown automatisch mit Ja bestätigt.",
                .DialogType = HeimdallDialogType.Warning,
                .Buttons = HeimdallDialogButtons.YesNo,
                .DefaultResult = HeimdallDialogResult.Yes,
                .CountdownSeconds = 8,
                .CountdownAction = HeimdallDialogCountdownAction.TriggerDefaultButton,
                .TimeoutResult = HeimdallDialogResult.Yes,
                .IsDestructiveAction = True,
                .StopCountdownOnUserInput = False
            })
            ShowResult(response)
        End Sub

        Private Sub btnDoNotAskAgain_Click(sender As Object, e As RoutedEventArgs)
            ' The checkbox uses custom text, and its state comes back in DoNotAskAgain, which
            ' ShowResult displays.
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Title = "Optionaler Hinweis",
                .Message = "Diese Meldung demonstriert die optionale Checkbox.",
                .DialogType = HeimdallDialogType.Information,
                .Buttons = HeimdallDialogButtons.OKCancel,
                .ShowDoNotAskAgain = True,
                .DoNotAskAgainText = "Diesen Hinweis künftig ausblenden"
            })
            ShowResult(response)
        End Sub

        Private Sub btnPauseOnHover_Click(sender As Object, e As RoutedEventArgs)
            ' A ten-second countdown ends via the Cancel button, with PauseCountdownOnMouseOver
            ' True and StopCountdownOnUserInput False, so hover pausing is observed separately
            ' from stopping on input.
            Dim response = HeimdallDialogService.Show(New HeimdallDialogOptions() With {
                .Title = "Pausierbarer Countdown",
                .Message = "Solange sich der Mauszeiger über der Meldung befindet, pausiert der Countdown.",
                .DialogType = HeimdallDialogType.Information,
                .Buttons = HeimdallDialogButtons.OKCancel,
                .CountdownSeconds = 10,
                .CountdownAction = HeimdallDialogCountdownAction.TriggerCancelButton,
                .PauseCountdownOnMouseOver = True,
                .StopCountdownOnUserInput = False
            })
            ShowResult(response)
        End Sub

        Private Sub ShowResult(response As HeimdallDialogResponse)
            ' Shows all three response fields on one line, so timeout and checkbox outcomes can be
            ' compared across the buttons.
            txtLastResult.Text = $"Letztes Ergebnis: {response.Result} | Timeout: {response.WasTimedOut} | Nicht erneut anzeigen: {response.DoNotAskAgain}"
        End Sub

    End Class

End Namespace
