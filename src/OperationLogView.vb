' Code-behind for the operation log view: it exposes an observable entry list for binding,
' declares events for repeat and password-change requests on an entry, and opens context help
' while returning focus to the help button afterwards.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class OperationLogView

    Private _lastHelpButton As Button
    Private _dialogOwnerWindow As Window
    Private _dialogBackdrop As Border

    ''' <summary>
    ''' Being an ObservableCollection, bound lists update as entries are added or removed.
    ''' </summary>
    Public ReadOnly Property Entries As New ObservableCollection(Of OperationLogEntry)

    Public Event OperationRepeatRequested(sender As Object, e As OperationLogEntry)
    Public Event OperationPasswordChangeRequested(sender As Object, e As OperationLogEntry)
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        ' As in the settings view, the sender is kept only when it is a Button, so focus can
        ' return to it once the slider closes.
        _lastHelpButton = TryCast(sender, Button)
        OperationLogHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub OperationLog_Help_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "Protokoll/Protokoll.json")
    End Sub

    Private Sub OperationLogHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub
End Class
