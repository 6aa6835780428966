' Code-behind for the global Heimdall settings panel: the constructor loads the stored settings,
' fills the session-timeout combo box with fixed minute choices, and only then wires up the change
' and save handlers. Each choice carries its minute value in Tag, so saving reads Tag back instead
' of parsing display text. The status line reports, in turn, the load result, any unsaved edit,
' and the outcome of each save. A help button opens a slider with a JSON help page, and focus
' returns to that button when the slider closes.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports WPFLernenUI.Heimdall.Services

Public Class HeimdallSettingsView

    ''' <summary>
    ''' Remembers the button that opened the help slider so the Closed handler can hand focus back
    ''' to it; it stays Nothing when the sender is not a Button.
    ''' </summary>
    Private _lastHelpButton As Button

    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)
        HeimdallSettingsHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub SessionHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Settings/Heimdall/SitzungUndAutomatischeAbmeldung.json")
    End Sub

    Private Sub HeimdallSettingsHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        Dim statusText As String = Nothing
        Dim settings = HeimdallSettingsService.Load(statusText)
        ' Zero stands for "off"; the save error text lists these same values, so a new option
        ' belongs in both places.
        Dim timeoutOptions As Integer() = {0, 1, 5, 15, 30, 60, 120}

        For Each timeoutMinutes In timeoutOptions
            ' The label covers three cases: 0 gives "Aus", 1 gives singular "1 Minute", and 15
            ' gives "15 Minuten". Tag keeps the raw integer for saving.
            Dim item As New ComboBoxItem() With {
                .Content = If(timeoutMinutes = 0, "Aus",
                              If(timeoutMinutes = 1,
                                 "1 Minute",
                                 timeoutMinutes.ToString() & " Minuten")),
                .Tag = timeoutMinutes
            }

            cmbSessionTimeout.Items.Add(item)

            ' If the stored value matches no option, nothing is selected, and saving then asks the
            ' user to pick a time.
            If timeoutMinutes = settings.SessionTimeoutMinutes Then
                cmbSessionTimeout.SelectedItem = item
            End If
        Next

        ' If Load leaves statusText as Nothing, the neutral ready text is shown instead.
        txtHeimdallSettingsStatus.Text = If(statusText, "Bereit.")

        ' The handlers are attached after the initial selection, so filling the list does not mark
        ' the settings as unsaved.
        AddHandler cmbSessionTimeout.SelectionChanged, AddressOf TimeoutSelectionChanged
        AddHandler btnSaveHeimdallSettings.Click, AddressOf SaveSettings_Click
        UpdateFooterVersion()
    End Sub

    Private Sub TimeoutSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        txtHeimdallSettingsStatus.Text = "Nicht gespeicherte Änderungen."
    End Sub

    Private Sub SaveSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedItem = TryCast(cmbSessionTimeout.SelectedItem, ComboBoxItem)

        ' The type check makes the CInt below unable to fail on a missing or foreign Tag.
        If selectedItem Is Nothing OrElse Not TypeOf selectedItem.Tag Is Integer Then
            txtHeimdallSettingsStatus.Text = "Bitte eine Zeit für die automatische Abmeldung auswählen."
            Return
        End If

        ' Only the listed exception types become status messages; any other exception from Save
        ' propagates to the caller.
        Try
            HeimdallSettingsService.Save(New HeimdallSettings() With {
                .SessionTimeoutMinutes = CInt(selectedItem.Tag)
        })

            txtHeimdallSettingsStatus.Text = "Globale Heimdall-Einstellungen gespeichert."
        Catch ex As ArgumentException
            txtHeimdallSettingsStatus.Text = "Ungültige Zeitvorgabe. Erlaubt sind Aus, 1, 5, 15, 30, 60 und 120 Minuten."
        Catch ex As UnauthorizedAccessException
            txtHeimdallSettingsStatus.Text = "Speichern fehlgeschlagen: Keine Schreibberechtigung für die Heimdall-Einstellungen."
        Catch ex As Security.SecurityException
            txtHeimdallSettingsStatus.Text = "Speichern fehlgeschlagen: Der Zugriff auf die Heimdall-Einstellungen wurde verweigert."
        Catch ex As IO.IOException
            txtHeimdallSettingsStatus.Text = "Speichern fehlgeschlagen: Die Einstellungsdatei konnte nicht geschrieben werden. Bitte Dateisperren und Speicherplatz prüfen."
        End Try
    End Sub

    Private Sub UpdateFooterVersion()
        Dim asm = Reflection.Assembly.GetEntryAssembly()

        If asm Is Nothing Then
            asm = Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim ver = asm.GetName().Version

        If ver IsNot Nothing Then
            Dim versionText As String = ver.Major & "." & ver.Minor

            If ver.Build > 0 OrElse ver.Revision > 0 Then
                ' Math.Max keeps an undefined build value (-1) from printing as a negative number.
                versionText &= "." & Math.Max(0, ver.Build)
            End If

            If ver.Revision > 0 Then
                versionText &= "." & ver.Revision
            End If

            txtFooterVersion.Text = "Heimdall V" & versionText
        End If
    End Sub

End Class
