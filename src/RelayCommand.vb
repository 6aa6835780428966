' Adapts a parameterless action and an optional predicate to the WPF ICommand contract; Execute
' and CanExecute both ignore the command parameter.
Imports System.Windows.Input

''' <summary>
''' Minimaler ICommand für lokale Dashboard-Aktionen.
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action
    Private ReadOnly _canExecute As Func(Of Boolean)

    Public Sub New(executeAction As Action, Optional canExecuteFunc As Func(Of Boolean) = Nothing)

        If executeAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(executeAction))
        End If

        _execute = executeAction
        _canExecute = canExecuteFunc

    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute

        ' Without a predicate the command is always executable; otherwise the predicate is
        ' evaluated again on every query.
        Return If(_canExecute Is Nothing, True, _canExecute())

    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute

        _execute()

    End Sub

    ''' <summary>
    ''' Löst eine erneute CanExecute-Auswertung aus.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()

        ' Nothing raises this automatically, so the owner must call it after anything the
        ' predicate reads has changed, or bound controls keep a stale enabled state.
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)

    End Sub

End Class
