' Asks for a password or a QuickKey choice at a screen point, or in notice mode shows a non-modal
' message with only a close button. The notice constructor chains into the main constructor and
' then sets the mode flag and hides the inputs. The Loaded handler reads the flag later, so it
' sees notice mode. Modal use ends through DialogResult with PasswordResult or KeyIdResult set,
' the notice ends through Close, and every instance closes when the session ends.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Interop
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Views
''' <summary>QuickCrypt-Dialog. Passwortmodus, Quickkey-Auswahl oder — mit <c>noticeMode</c> — als nicht-modaler Hinweis.</summary>
Partial Public Class QuickCryptPromptWindow

    ''' <summary>
    ''' Set only by OkClick after validation, so it stays Nothing on cancel.
    ''' </summary>
    Public Property PasswordResult As String
    Public Property KeyIdResult As String

    Private ReadOnly _passwordMode As Boolean
    Private ReadOnly _noticeMode As Boolean
    ''' <summary>
    ''' Window to bring forward when the notice closes. IntPtr.Zero means none.
    ''' </summary>
    Private ReadOnly _sourceWindow As IntPtr
    ''' <summary>
    ''' Captured in OnClosing, while IsActive still reflects whether this window had focus.
    ''' </summary>
    Private _returnFocusOnClose As Boolean

    ''' <summary>Nicht-modales Hinweisfenster.</summary>
    Public Sub New(message As String, point As QuickCryptNative.POINT, Optional sourceWindow As IntPtr = Nothing)
        ' With Nothing for items the key list stays empty. The notice settings below override what
        ' the chained constructor set.
        Me.New(False, Nothing, Nothing, point)
        _noticeMode = True
        _sourceWindow = sourceWindow
        ShowActivated = True
        Topmost = True

        Title = "QuickCrypt – Hinweis"
        Hint.Text = message
        Keys.Visibility = Visibility.Collapsed
        Password.Visibility = Visibility.Collapsed
        ErrorText.Visibility = Visibility.Collapsed
        ConfirmButton.Visibility = Visibility.Collapsed
        ConfirmButton.IsDefault = False
        CancelButton.Content = "Schließen"
        CancelButton.ToolTip = "Hinweis schließen"
        ' Escape is handled by NoticeKeyDown instead.
        CancelButton.IsCancel = False

        AddHandler PreviewKeyDown, AddressOf NoticeKeyDown
    End Sub


    Public Sub New(passwordMode As Boolean, items As IEnumerable(Of QuickCryptKeyInfo), defaultId As String,
                   point As QuickCryptNative.POINT)
        InitializeComponent()
        _passwordMode = passwordMode

        Hint.Text = If(passwordMode,
                "Bitte das Passwort für diesen Text eingeben.",
                "Bitte einen QuickKey auswählen.")

        Password.Visibility = If(passwordMode, Visibility.Visible, Visibility.Collapsed)
        Keys.Visibility = If(passwordMode, Visibility.Collapsed, Visibility.Visible)

        If items IsNot Nothing Then
            Keys.ItemsSource = items.ToList()
            ' FirstOrDefault yields Nothing when no KeyId matches, which leaves SelectedIndex at
            ' -1. For example, defaultId "b" against keys "a" and "c" falls back to index 0 on the
            ' next line.
            Keys.SelectedItem = Keys.Items.Cast(Of QuickCryptKeyInfo)().FirstOrDefault(Function(k) k.KeyId = defaultId)
            If Keys.SelectedIndex < 0 AndAlso Keys.Items.Count > 0 Then Keys.SelectedIndex = 0
        End If

        AddHandler SessionManager.SessionEnding, AddressOf SessionEnded
        AddHandler Closed, AddressOf OnClosed
        AddHandler Loaded,
            Sub()
                If _noticeMode Then
                    Activate()
                    QuickCryptNative.SetForegroundWindow(New WindowInteropHelper(Me).Handle)
                    CancelButton.Focus()
                Else
                    ' Only the modal dialogs are placed at the given point.
                    QuickCryptNative.PositionWindow(Me, point)
                    If _passwordMode Then Password.Focus() Else Keys.Focus()
                End If
            End Sub
    End Sub

    Private Sub SessionEnded(reason As SessionEndReason)
        ' Invoke runs Close on the window's dispatcher thread and waits for it to finish.
        Dispatcher.Invoke(Sub() Close())
    End Sub

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' Focus goes back to the source only if the notice was active when closing began.
        _returnFocusOnClose = _noticeMode AndAlso IsActive
        MyBase.OnClosing(e)
    End Sub


    ''' <summary>
    ''' Handler of the Closed event: drops the session subscription and, when this window held the
    ''' focus, hands it back to the source window.
    ''' </summary>
    Private Overloads Sub OnClosed(sender As Object, e As EventArgs)
        RemoveHandler SessionManager.SessionEnding, AddressOf SessionEnded
        If _returnFocusOnClose AndAlso _sourceWindow <> IntPtr.Zero Then QuickCryptNative.SetForegroundWindow(_sourceWindow)
    End Sub

    Private Sub OkClick(sender As Object, e As RoutedEventArgs)
        ' The notice is not shown with ShowDialog, so it closes directly instead of setting
        ' DialogResult.
        If _noticeMode Then Close() : Return
        If _passwordMode Then
            ' Empty or whitespace-only input keeps the dialog open with an error message.
            If String.IsNullOrWhiteSpace(Password.Password) Then
                ErrorText.Text = "Bitte ein Passwort eingeben." : Return
            End If
            PasswordResult = Password.Password
        Else
            Dim key = TryCast(Keys.SelectedItem, QuickCryptKeyInfo)
            If key Is Nothing Then
                ErrorText.Text = "Bitte einen QuickKey auswählen." : Return
            End If
            KeyIdResult = key.KeyId
        End If
        ' Setting DialogResult closes the modal dialog, and ShowDialog returns this value.
        DialogResult = True
    End Sub

    Private Sub CancelClick(sender As Object, e As RoutedEventArgs)
        If _noticeMode Then Close() : Return
        DialogResult = False
    End Sub

    Private Sub NoticeKeyDown(sender As Object, e As Input.KeyEventArgs)
        If _noticeMode AndAlso e.Key = Input.Key.Escape Then
            e.Handled = True
            Close()
        End If
    End Sub

    Private Sub DragHeader(sender As Object, e As Input.MouseButtonEventArgs)
        ' DragMove needs the left button held down, hence the check.
        If e.LeftButton = Input.MouseButtonState.Pressed Then DragMove()
    End Sub
End Class
End Namespace
