' Builds a borderless modal WPF dialog in code and exposes it through three shared entry points:
' login, PIN change or disable, and protection-level change. Each entry point passes a mode to the
' private constructor, which decides which password fields are shown. It then calls ShowRequest,
' which runs the dialog and returns a PinChangeRequest, or Nothing on cancel. ConfirmClick
' validates input and stores the result before closing. ShowRequest's Finally block restores the
' cursor, detaches the session handler and wipes every field, so each instance is used for one
' request.
Imports System.Text.RegularExpressions

Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Imports WPFLernenUI.Heimdall.Core
Namespace Dialogs
Public NotInheritable Class PinEntryWindow
    Inherits Window

    Private ReadOnly _credential As PasswordBox = New PasswordBox()
    Private ReadOnly _pin As PasswordBox = New PasswordBox()
    Private ReadOnly _repeat As PasswordBox = New PasswordBox()
    Private ReadOnly _error As TextBlock = New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.Orange, .Margin = New Thickness(0, 10, 0, 0)}
    ''' <summary>
    ''' True for change/disable requests; the credential box is then never added to the layout.
    ''' </summary>
    Private ReadOnly _management As Boolean
    Private ReadOnly _disable As Boolean
    ''' <summary>
    ''' When set, the single credential box must itself hold a 4–12 digit PIN before confirming.
    ''' </summary>
    Private ReadOnly _validateCredentialAsPin As Boolean
    ''' <summary>
    ''' Written only by ConfirmClick on success and read by ShowRequest after ShowDialog returns
    ''' True.
    ''' </summary>
    Private _result As PinChangeRequest

    ''' <summary>
    ''' The management and disable flags select the fields: a login shows only the credential box; a
    ''' change shows new PIN plus repeat; a disable shows no input at all, only the confirm button.
    ''' </summary>
    Private Sub New(title As String, message As String, management As Boolean, disable As Boolean, Optional credentialLabel As String = Nothing, Optional confirmText As String = Nothing, Optional validateCredentialAsPin As Boolean = False)
        _management = management
        _disable = disable
        _validateCredentialAsPin = validateCredentialAsPin
        Me.Title = title
        Me.Width = 510
        Me.SizeToContent = SizeToContent.Height
        Me.ResizeMode = ResizeMode.NoResize
        Me.WindowStyle = WindowStyle.None
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Me.ShowInTaskbar = False
        Me.Background = TryCast(Application.Current.TryFindResource("BrushHeimdallCardSurfaceAlt"), Brush)
        Dim layout = New StackPanel() With {.Margin = New Thickness(24)}
        Dim heading = New TextBlock() With {.Text = title, .FontSize = 19, .FontWeight = FontWeights.SemiBold, .Foreground = Brushes.White}
        ' With WindowStyle None there is no title bar, so the heading acts as the drag handle.
        AddHandler heading.MouseLeftButtonDown, Sub(sender, args)

                                                    If args.LeftButton = MouseButtonState.Pressed Then Me.DragMove()

                                                End Sub
        layout.Children.Add(heading)
        layout.Children.Add(New TextBlock() With {.Text = message, .TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.LightGray, .Margin = New Thickness(0, 10, 0, 16)})
        If Not management Then AddField(layout, If(credentialLabel, "PIN"), _credential)
        If management AndAlso Not disable Then
            AddField(layout, "Neue PIN (4–12 Ziffern)", _pin)
            AddField(layout, "Neue PIN wiederholen", _repeat)
        End If
        layout.Children.Add(_error)
        Dim buttons = New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 20, 0, 0)}
        Dim cancel = New Button() With {.Content = "Abbrechen", .IsCancel = True, .MinWidth = 110, .Height = 40, .Margin = New Thickness(0, 0, 10, 0), .Style = TryCast(Application.Current.TryFindResource("SecondaryActionButton"), Style)}
        ' Button text falls out of the two flags, for example management=True and disable=False
        ' gives "Speichern"; a caller-supplied confirmText overrides it.
        Dim defaultConfirmText = If(management, If(disable, "PIN deaktivieren", "Speichern"), "Entsperren")
        Dim confirm = New Button() With {.Content = If(confirmText, defaultConfirmText), .IsDefault = True, .MinWidth = 120, .Height = 40, .Style = TryCast(Application.Current.TryFindResource("PrimaryActionButton"), Style)}
        AddHandler confirm.Click, AddressOf ConfirmClick
        buttons.Children.Add(cancel)
        buttons.Children.Add(confirm)
        layout.Children.Add(buttons)
        Dim card = New Border() With {.BorderThickness = New Thickness(1), .BorderBrush = TryCast(Application.Current.TryFindResource("BrushHeimdallCardBorder"), Brush)}
        card.Child = layout
        Me.Content = card

        ' Focus is deferred to Loaded because the boxes cannot take focus before the window is
        ' shown; in disable mode nothing is focused.
        AddHandler Me.Loaded, Sub(sender, args)

                                  If Not management Then _credential.Focus()
                                  If management AndAlso Not disable Then _pin.Focus()

                              End Sub
    End Sub

    Private Shared Sub AddField(panel As StackPanel, label As String, box As PasswordBox)
        panel.Children.Add(New TextBlock() With {.Text = label, .Foreground = Brushes.LightGray, .Margin = New Thickness(0, 12, 0, 5)})
        box.Style = TryCast(Application.Current.TryFindResource("HeimdallInputPasswordBox"), Style)
        box.MinHeight = 36
        ' The length cap is chosen from the label text: "Neue PIN wiederholen" contains "PIN", so
        ' it gets 12; a custom label without "PIN" would get 1024.
        box.MaxLength = If(label.IndexOf("PIN", StringComparison.OrdinalIgnoreCase) >= 0, 12, 1024)
        AutomationProperties.SetName(box, label)
        panel.Children.Add(box)
    End Sub

    Private Sub ConfirmClick(sender As Object, e As RoutedEventArgs)

        If _validateCredentialAsPin Then
            Dim current = _credential.Password
            ' \A and \z anchor the whole string, so unlike $ a trailing newline cannot slip
            ' through; with the length check this accepts exactly 4 to 12 ASCII digits.
            If current.Length < 4 OrElse current.Length > 12 OrElse Not Regex.IsMatch(current, "\A[0-9]+\z") Then
                _error.Text = "Bitte 4 bis 12 Ziffern eingeben."
                Return
            End If
        End If

        If _management AndAlso Not _disable Then
            Dim initialValue = _pin.Password
            Dim repeatValue = _repeat.Password
            If initialValue.Length < 4 OrElse initialValue.Length > 12 OrElse Not Regex.IsMatch(initialValue, "\A[0-9]+\z") Then
                _error.Text = "Bitte 4 bis 12 Ziffern eingeben."
                Return
            End If
            ' Checked only after the format check, so the mismatch message appears only for an
            ' otherwise valid PIN.
            If initialValue <> repeatValue Then
                _error.Text = "Die PIN-Eingaben stimmen nicht überein."
                Return
            End If
        End If

        ' In management mode Credential is the untouched, empty credential box; NewPin stays
        ' Nothing when disabling, which callers can use to tell disable from change.
        _result = New PinChangeRequest() With {.Credential = _credential.Password, .NewPin = If(_management AndAlso Not _disable, _pin.Password, Nothing)}
        ' Setting DialogResult closes the modal window and makes ShowDialog return True.
        DialogResult = True
    End Sub

    ''' <summary>
    ''' The event may arrive off the UI thread, hence Invoke; closing without DialogResult makes
    ''' ShowDialog return False, so ShowRequest yields Nothing.
    ''' </summary>
    Private Sub SessionEnding(reason As SessionEndReason)
        Dispatcher.Invoke(Sub() Close())
    End Sub

    Private Function ShowRequest() As PinChangeRequest
        ' Owner is the currently active window other than this one, so CenterOwner has a reference
        ' point; with none active the dialog has no owner.
        Dim activeWindow = System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.Cast(Of Window)(Application.Current.Windows), Function(candidate) candidate.IsActive AndAlso Not ReferenceEquals(candidate, Me))
        If activeWindow IsNot Nothing Then Me.Owner = activeWindow
        ' The plain login dialog does not subscribe, so it is not closed when the session ends.
        If _management OrElse _validateCredentialAsPin Then AddHandler SessionManager.SessionEnding, AddressOf SessionEnding
        Dim previousCursor = Mouse.OverrideCursor
        Try
            ' Clears any app-wide override such as a busy cursor, so the dialog gets normal
            ' pointers; the previous value returns in Finally.
            Mouse.OverrideCursor = Nothing
            If ShowDialog() = True Then Return _result
            Return Nothing
        Finally
            Mouse.OverrideCursor = previousCursor
            If _management OrElse _validateCredentialAsPin Then RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnding
            ' Wiping the boxes and the result runs on every path, including cancel and exceptions,
            ' so no entered PIN stays in the window.
            _credential.Clear()
            _pin.Clear()
            _repeat.Clear()
            _result = Nothing
        End Try
    End Function

    Public Shared Function RequestLogin(paranoia As Boolean) As String
        ' Re-enters itself on the UI thread when called from a worker, because WPF windows must be
        ' created there.
        If Not Application.Current.Dispatcher.CheckAccess() Then Return Application.Current.Dispatcher.Invoke(Of String)(Function() RequestLogin(paranoia))
        Dim loginMessage As String
        If paranoia Then
            loginMessage = "Der Login-Slot wurde entfernt. Du hast genau einen Versuch. Nur die richtige PIN stellt ihn wieder her. Bei Abbruch bleibt der Zugang über dein Profilpasswort erhalten."
        Else
            loginMessage = "Gib die PIN für diesen Anmeldeschlüssel ein."
        End If
        Dim result = New PinEntryWindow("PIN eingeben", loginMessage, False, False).ShowRequest()
        ' Returns only the credential string; Nothing means the user cancelled or the dialog
        ' closed.
        Return If(result Is Nothing, Nothing, result.Credential)
    End Function

    ''' <summary>
    ''' Unlike the other two entry points this one does not marshal to the dispatcher, so it must be
    ''' called on the UI thread.
    ''' </summary>
    Public Shared Function RequestChange(title As String, disable As Boolean, paranoia As Boolean) As PinChangeRequest
        Dim message As String = "Bestätige die Änderung für den ausgewählten Anmeldeschlüssel."
        If paranoia AndAlso Not disable Then message &= " Im Paranoia-Modus entfernt Heimdall den Login-Slot vor jeder PIN-Abfrage. Nur ein richtiger Versuch stellt ihn wieder her."
        Return New PinEntryWindow(title, message, True, disable).ShowRequest()
    End Function

    Public Shared Function RequestModeChange() As String
        If Not Application.Current.Dispatcher.CheckAccess() Then Return Application.Current.Dispatcher.Invoke(Of String)(Function() RequestModeChange())
        Dim message As String = "Gib deine bestehende PIN ein, damit Heimdall den PIN-Schutz mit der neuen Schutzstufe aktualisieren kann. Deine PIN bleibt unverändert."
        ' Uses the credential box as a PIN field with digit validation, so an existing PIN is
        ' checked for format before it is returned.
        Dim result = New PinEntryWindow("Schutzstufe ändern", message, False, False, "Bestehende PIN", "Schutzstufe übernehmen", True).ShowRequest()
        Return If(result Is Nothing, Nothing, result.Credential)
    End Function
End Class
End Namespace
