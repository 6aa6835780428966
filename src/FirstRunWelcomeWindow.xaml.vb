' Runs a first-run setup wizard that steps through a fixed sequence of panels, then checks a
' profile name, matching passwords, a storage folder and a vault name before passing them to
' FirstRunSetupService.TryCreate. A single step index picks the visible panel, and -1 means the
' welcome screen is shown instead of the wizard. Each password can be revealed through a paired
' PasswordBox and TextBox, and leaving the credentials step or closing the window moves that text
' back or clears it. Skip records a dismissal through the service, while Later only closes.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Services

Partial Public Class FirstRunWelcomeWindow
    ''' <summary>
    ''' Order matters: index 2 must be CredentialsPanel and 3 StoragePanel, because ShowStep and
    ''' FinishSetup use those literal indices.
    ''' </summary>
    Private ReadOnly _steps As FrameworkElement()
    ''' <summary>
    ''' -1 stands for the welcome screen; valid wizard steps run from 0 to _steps.Length - 1.
    ''' </summary>
    Private _currentStep As Integer = -1

    Public Sub New()
        InitializeComponent()
        ' Filled after InitializeComponent because the named panels exist only once the XAML has
        ' loaded.
        _steps = {
            TutorialPanel,
            NextPanel,
            CredentialsPanel,
            StoragePanel,
            StorageInfoPanel,
            MoreOptionsPanel,
            FinalPanel
        }
    End Sub

    Private Sub StartTutorial_Click(sender As Object, e As RoutedEventArgs)
        ShowStep(0)
    End Sub

    Private Sub ShowStep(stepIndex As Integer)
        ' Leaving step 2 puts any revealed password back into its PasswordBox, so it does not stay
        ' readable in a hidden TextBox; this must run before _currentStep is overwritten.
        If _currentStep = 2 AndAlso stepIndex <> 2 Then
            HidePasswords()
        End If
        _currentStep = stepIndex

        SetupStatusText.Visibility = Visibility.Collapsed
        WelcomePanel.Visibility = Visibility.Collapsed
        WelcomeActions.Visibility = Visibility.Collapsed

        For Each stepPanel In _steps
            stepPanel.Visibility = Visibility.Collapsed
        Next
        _steps(stepIndex).Visibility = Visibility.Visible

        WizardActions.Visibility = Visibility.Visible
        ' With seven panels the last index is 6, so only the final panel shows the start label.
        WizardNextButton.Content = If(stepIndex = _steps.Length - 1, "Heimdall starten", "Weiter")
    End Sub

    Private Sub BrowseStorage_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFolderDialog With {
            .Title = "Speicherort für Heimdall-Tresore auswählen",
            .Multiselect = False
        }

        ' ShowDialog returns a nullable Boolean, so both cancel (False) and Nothing keep the
        ' previous path.
        If dialog.ShowDialog(Me) = True Then
            StoragePathInput.Text = dialog.FolderName
        End If
    End Sub

    Private Sub ToggleProfilePassword_Click(sender As Object, e As RoutedEventArgs)
        TogglePassword(ProfilePasswordInput, ProfilePasswordVisible, ShowProfilePasswordButton)
    End Sub

    Private Sub ToggleConfirmPassword_Click(sender As Object, e As RoutedEventArgs)
        TogglePassword(ConfirmPasswordInput, ConfirmPasswordVisible, ShowConfirmPasswordButton)
    End Sub

    ''' <summary>
    ''' Which way to swap is decided by the PasswordBox visibility alone, so the two fields must
    ''' never be visible together; hiding also clears the TextBox.
    ''' </summary>
    Private Sub TogglePassword(hiddenField As PasswordBox, visibleField As TextBox, toggleButton As Button)
        If hiddenField.Visibility = Visibility.Visible Then
            visibleField.Text = hiddenField.Password
            hiddenField.Visibility = Visibility.Collapsed
            visibleField.Visibility = Visibility.Visible
            toggleButton.Content = "Verbergen"
        Else
            hiddenField.Password = visibleField.Text
            visibleField.Clear()
            visibleField.Visibility = Visibility.Collapsed
            hiddenField.Visibility = Visibility.Visible
            toggleButton.Content = "Anzeigen"
        End If
    End Sub

    Private Sub HidePasswords()
        If ProfilePasswordVisible.Visibility = Visibility.Visible Then
            TogglePassword(ProfilePasswordInput, ProfilePasswordVisible, ShowProfilePasswordButton)
        End If
        If ConfirmPasswordVisible.Visibility = Visibility.Visible Then
            TogglePassword(ConfirmPasswordInput, ConfirmPasswordVisible, ShowConfirmPasswordButton)
        End If
    End Sub

    Private Sub WizardBack_Click(sender As Object, e As RoutedEventArgs)
        ' Back from step 0 (or -1) returns to the welcome screen instead of indexing -1.
        If _currentStep <= 0 Then
            For Each stepPanel In _steps
                stepPanel.Visibility = Visibility.Collapsed
            Next
            _currentStep = -1
            WizardActions.Visibility = Visibility.Collapsed
            WelcomePanel.Visibility = Visibility.Visible
            WelcomeActions.Visibility = Visibility.Visible
            Return
        End If

        ShowStep(_currentStep - 1)
    End Sub

    Private Sub WizardNext_Click(sender As Object, e As RoutedEventArgs)
        ' On the last step Next finishes instead of advancing, which also keeps the index inside
        ' the array.
        If _currentStep >= _steps.Length - 1 Then
            FinishSetup()
            Return
        End If

        ShowStep(_currentStep + 1)
    End Sub

    Private Sub FinishSetup()
        Dim profileName = ProfileNameInput.Text.Trim()
        ' Reads whichever field is visible, because edits made while revealed exist only in the
        ' TextBox.
        Dim password = If(ProfilePasswordVisible.Visibility = Visibility.Visible, ProfilePasswordVisible.Text, ProfilePasswordInput.Password)
        Dim confirmPassword = If(ConfirmPasswordVisible.Visibility = Visibility.Visible, ConfirmPasswordVisible.Text, ConfirmPasswordInput.Password)

        ' Example: name "Anna", password "x", confirmation "y" fails and returns to step 2;
        ' ShowStep collapses the status text, so the error is set after it.
        If String.IsNullOrWhiteSpace(profileName) OrElse
           String.IsNullOrWhiteSpace(password) OrElse
           password <> confirmPassword Then
            ShowStep(2)
            ShowSetupError("Bitte Profilnamen und Passwort eingeben und die Passwortbestätigung prüfen.")
            Return
        End If

        If String.IsNullOrWhiteSpace(StoragePathInput.Text) OrElse
           String.IsNullOrWhiteSpace(VaultNameInput.Text) Then
            ShowStep(3)
            ShowSetupError("Bitte Speicherordner und Tresornamen festlegen.")
            Return
        End If

        ' Disabled to block a second click during TryCreate; Finally re-enables it even if the
        ' call throws.
        WizardNextButton.IsEnabled = False
        Try
            Dim errorMessage As String = Nothing
            If FirstRunSetupService.TryCreate(profileName, password, StoragePathInput.Text, VaultNameInput.Text, errorMessage) Then
                Close()
                Return
            End If

            ' Shows whatever TryCreate left in errorMessage when it returned False.
            ShowSetupError(errorMessage)
        Finally
            WizardNextButton.IsEnabled = True
        End Try
    End Sub

    Private Sub ShowSetupError(message As String)
        SetupStatusText.Text = message
        SetupStatusText.Visibility = Visibility.Visible
    End Sub

    Private Sub Skip_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Close runs only if DismissWizard succeeds; otherwise the window stays open and shows
            ' the exception text.
            FirstRunSetupService.DismissWizard()
            Close()
        Catch ex As Exception
            ShowSetupError("Die Auswahl konnte nicht gespeichert werden: " & ex.Message)
        End Try
    End Sub

    Private Sub Later_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' All four password fields are cleared so no entered text remains in the controls after
        ' closing.
        ProfilePasswordInput.Clear()
        ConfirmPasswordInput.Clear()
        ProfilePasswordVisible.Clear()
        ConfirmPasswordVisible.Clear()
        MyBase.OnClosed(e)
    End Sub
End Class
