' Shared helpers that keep a pair of credential radio buttons (login key versus manual password)
' and the related password field consistent with whether a session is logged in. The default-mode
' method picks the initial option; the update method sets enabled state, opacity and tooltip from
' the current choice, so it is meant to be called again whenever the choice or the login state
' changes.
Imports System.Windows.Controls

Namespace Helpers

Public NotInheritable Class CredentialUiHelper
    Private Sub New()
    End Sub

    Public Shared Sub ApplyDefaultCredentialMode(
        rbUseLoginKey As RadioButton,
        rbUseManualPassword As RadioButton
    )
        ' Both buttons are needed to set a consistent pair, so with either one missing nothing is
        ' changed.
        If rbUseLoginKey Is Nothing OrElse rbUseManualPassword Is Nothing Then
            Return
        End If

        ' Logged in, the login key becomes the default; otherwise it is dimmed and disabled, and
        ' the manual password is preselected.
        If Core.SessionManager.IsLoggedIn Then
            rbUseLoginKey.IsEnabled = True
            rbUseLoginKey.Opacity = 1.0
            rbUseLoginKey.IsChecked = True
            rbUseManualPassword.IsChecked = False
        Else
            rbUseLoginKey.IsEnabled = False
            rbUseLoginKey.Opacity = 0.5
            rbUseLoginKey.IsChecked = False
            rbUseManualPassword.IsChecked = True
        End If
    End Sub

    Public Shared Sub UpdatePasswordState(
        rbUseLoginKey As RadioButton,
        rbUseManualPassword As RadioButton,
        passwordBox As PasswordBox,
        passwordLabel As TextBlock
    )
        Dim loggedIn = Core.SessionManager.IsLoggedIn
        ' A null or unset IsChecked counts as not using the login key, so the password field stays
        ' active.
        Dim usingLoginKey = rbUseLoginKey IsNot Nothing AndAlso rbUseLoginKey.IsChecked.GetValueOrDefault(False)

        ' Each control is updated independently and skipped when Nothing, so callers may pass only
        ' the controls they have.
        If rbUseLoginKey IsNot Nothing Then
            rbUseLoginKey.IsEnabled = loggedIn
            rbUseLoginKey.Opacity = If(loggedIn, 1.0, 0.5)
        End If

        If rbUseManualPassword IsNot Nothing Then
            rbUseManualPassword.IsEnabled = True
            rbUseManualPassword.Opacity = 1.0
        End If

        If passwordBox IsNot Nothing Then
            ' The password box is disabled and dimmed while the login key is chosen, and the
            ' tooltip explains why; otherwise the tooltip is cleared.
            passwordBox.IsEnabled = Not usingLoginKey
            passwordBox.Opacity = If(usingLoginKey, 0.55, 1.0)
            passwordBox.ToolTip = If(usingLoginKey,
                "Beim aktiven Anmeldeschlüssel wird das Passwortfeld nicht verwendet",
                Nothing)
        End If

        If passwordLabel IsNot Nothing Then
            passwordLabel.Opacity = If(usingLoginKey, 0.55, 1.0)
        End If
    End Sub

End Class
End Namespace
