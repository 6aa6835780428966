' Drives a WPF progress display in one of two shapes: a collapsible panel with header and detail
' text, or a single status line. Both shapes share one progress bar. Each public method wraps its
' work in RunOnUiThread, so worker threads can report progress, and the call blocks until the UI
' thread has applied it. Fields the chosen constructor did not set stay Nothing, and every update
' skips them. A typical run is Show, repeated Update calls, then Complete or SetCompleted; Reset
' collapses the panel and returns the bar to 0 of 100.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Helpers
    Public Class ProgressDisplayHelper

        ''' <summary>
        ''' Collapsed by Reset and made visible again by Show, Update, Complete, SetIndeterminate
        ''' and SetCompleted; Nothing in the status-line shape, where visibility is never changed.
        ''' </summary>
        Private ReadOnly _panel As FrameworkElement
        Private ReadOnly _header As TextBlock
        Private ReadOnly _detail As TextBlock
        Private ReadOnly _progressBar As ProgressBar
        ''' <summary>
        ''' Set only by the second constructor, so header/detail text and status text are never both
        ''' present.
        ''' </summary>
        Private ReadOnly _statusText As TextBlock

        ''' <summary>
        ''' Panel shape: _statusText stays Nothing, so the statusText arguments of the other methods
        ''' have no effect here.
        ''' </summary>
        Public Sub New(panel As FrameworkElement,
                       header As TextBlock,
                       detail As TextBlock,
                       progressBar As ProgressBar)
            _panel = panel
            _header = header
            _detail = detail
            _progressBar = progressBar
        End Sub

        ''' <summary>
        ''' Status-line shape: there is no panel, header or detail, so RunOnUiThread takes its
        ''' dispatcher from the progress bar first, then from the status text.
        ''' </summary>
        Public Sub New(statusText As TextBlock,
                       progressBar As ProgressBar)
            _statusText = statusText
            _progressBar = progressBar
        End Sub

        ''' <summary>
        ''' Unlike the display calls, this always overwrites the texts, using the defaults when they
        ''' are omitted. It also hides the panel and sets a determinate bar at 0 of 100.
        ''' </summary>
        Public Sub Reset(Optional headerText As String = "Verarbeitung läuft ...",
                         Optional detailText As String = "Bitte warten ...",
                         Optional statusText As String = "Bereit")
            RunOnUiThread(Sub()
                              If _panel IsNot Nothing Then
                                  _panel.Visibility = Visibility.Collapsed
                              End If

                              If _header IsNot Nothing Then
                                  _header.Text = headerText
                              End If

                              If _detail IsNot Nothing Then
                                  _detail.Text = detailText
                              End If

                              If _statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              If _progressBar IsNot Nothing Then
                                  _progressBar.IsIndeterminate = False
                                  _progressBar.Minimum = 0
                                  _progressBar.Maximum = 100
                                  _progressBar.Value = 0
                              End If
                          End Sub)
        End Sub

        ''' <summary>
        ''' Starts a run at value 0; with totalCount 0 or 1 the bar turns indeterminate instead (see
        ''' ApplyFileProgress). Header and detail are always overwritten, while a Nothing statusText
        ''' leaves the current status line unchanged.
        ''' </summary>
        Public Sub Show(headerText As String,
                        detailText As String,
                        totalCount As Integer,
                        Optional statusText As String = Nothing)
            RunOnUiThread(Sub()
                              EnsureVisible()

                              If _header IsNot Nothing Then
                                  _header.Text = headerText
                              End If

                              If _detail IsNot Nothing Then
                                  _detail.Text = detailText
                              End If

                              If _statusText IsNot Nothing AndAlso statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              ApplyFileProgress(0, totalCount)
                          End Sub)
        End Sub

        ''' <summary>
        ''' Same as Show but at currentValue, which is clamped, so Update(h, d, 12, 10) shows a full
        ''' bar of 10 rather than failing.
        ''' </summary>
        Public Sub Update(headerText As String,
                          detailText As String,
                          currentValue As Integer,
                          totalCount As Integer,
                          Optional statusText As String = Nothing)
            RunOnUiThread(Sub()
                              EnsureVisible()

                              If _header IsNot Nothing Then
                                  _header.Text = headerText
                              End If

                              If _detail IsNot Nothing Then
                                  _detail.Text = detailText
                              End If

                              If _statusText IsNot Nothing AndAlso statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              ApplyFileProgress(currentValue, totalCount)
                          End Sub)
        End Sub

        ''' <summary>
        ''' Rescales the bar to 0..1 so success fills it and failure empties it, whatever total the
        ''' earlier calls used.
        ''' </summary>
        Public Sub Complete(headerText As String,
                            detailText As String,
                            success As Boolean,
                            Optional statusText As String = Nothing)
            RunOnUiThread(Sub()
                              EnsureVisible()

                              If _header IsNot Nothing Then
                                  _header.Text = headerText
                              End If

                              If _detail IsNot Nothing Then
                                  _detail.Text = detailText
                              End If

                              If _statusText IsNot Nothing AndAlso statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              If _progressBar IsNot Nothing Then
                                  _progressBar.IsIndeterminate = False
                                  _progressBar.Minimum = 0
                                  _progressBar.Maximum = 1
                                  _progressBar.Value = If(success, 1, 0)
                              End If
                          End Sub)
        End Sub

        ''' <summary>
        ''' Touches only the status line and never shows the panel, so in the panel shape this call
        ''' changes nothing.
        ''' </summary>
        Public Sub SetStatus(statusText As String)
            RunOnUiThread(Sub()
                              If _statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If
                          End Sub)
        End Sub

        ''' <summary>
        ''' Each text is replaced only when passed, so SetIndeterminate() with no arguments keeps
        ''' the existing texts and only switches the bar to its busy animation.
        ''' </summary>
        Public Sub SetIndeterminate(Optional statusText As String = Nothing,
                                    Optional headerText As String = Nothing,
                                    Optional detailText As String = Nothing)
            RunOnUiThread(Sub()
                              EnsureVisible()

                              If _statusText IsNot Nothing AndAlso statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              If _header IsNot Nothing AndAlso headerText IsNot Nothing Then
                                  _header.Text = headerText
                              End If

                              If _detail IsNot Nothing AndAlso detailText IsNot Nothing Then
                                  _detail.Text = detailText
                              End If

                              If _progressBar IsNot Nothing Then
                                  _progressBar.IsIndeterminate = True
                                  _progressBar.Minimum = 0
                                  _progressBar.Maximum = 1
                                  _progressBar.Value = 0
                              End If
                          End Sub)
        End Sub

        ''' <summary>
        ''' Shows a full bar on a 0..1 scale without changing header or detail.
        ''' </summary>
        Public Sub SetCompleted(Optional statusText As String = Nothing)
            RunOnUiThread(Sub()
                              EnsureVisible()

                              If _statusText IsNot Nothing AndAlso statusText IsNot Nothing Then
                                  _statusText.Text = statusText
                              End If

                              If _progressBar IsNot Nothing Then
                                  _progressBar.IsIndeterminate = False
                                  _progressBar.Minimum = 0
                                  _progressBar.Maximum = 1
                                  _progressBar.Value = 1
                              End If
                          End Sub)
        End Sub

        ''' <summary>
        ''' Equivalent to Reset with its default header and detail, with only the status text chosen
        ''' by the caller.
        ''' </summary>
        Public Sub SetReset(Optional statusText As String = "Bereit")
            Reset("Verarbeitung läuft ...", "Bitte warten ...", statusText)
        End Sub

        ''' <summary>
        ''' Maps an item count onto the bar. A total of 1 or less gives no meaningful steps, so the
        ''' bar turns indeterminate. Otherwise Maximum becomes the total and the value is clamped to
        ''' 0..total: (3, 10) shows 3 of 10 and (-2, 10) shows 0. This must run on the UI thread,
        ''' which Show and Update ensure.
        ''' </summary>
        Private Sub ApplyFileProgress(currentValue As Integer, totalCount As Integer)
            If _progressBar Is Nothing Then Return

            If totalCount <= 1 Then
                _progressBar.IsIndeterminate = True
                _progressBar.Minimum = 0
                _progressBar.Maximum = 1
                _progressBar.Value = 0
                Return
            End If

            _progressBar.IsIndeterminate = False
            _progressBar.Minimum = 0
            _progressBar.Maximum = totalCount
            _progressBar.Value = Math.Max(0, Math.Min(currentValue, totalCount))
        End Sub

        ''' <summary>
        ''' Only the panel is revealed; in the status-line shape there is nothing to show.
        ''' </summary>
        Private Sub EnsureVisible()
            If _panel IsNot Nothing AndAlso _panel.Visibility <> Visibility.Visible Then
                _panel.Visibility = Visibility.Visible
            End If
        End Sub

        ''' <summary>
        ''' The dispatcher comes from the first assigned control in field order. If no control
        ''' exists, the action runs on the calling thread. Dispatcher.Invoke is synchronous, so a
        ''' worker calling these methods waits until the UI has updated, and a UI thread that is
        ''' itself waiting on that worker would never return.
        ''' </summary>
        Private Sub RunOnUiThread(action As Action)
            If action Is Nothing Then Return

            Dim dispatcher As Dispatcher = Nothing

            If _panel IsNot Nothing Then
                dispatcher = _panel.Dispatcher
            ElseIf _header IsNot Nothing Then
                dispatcher = _header.Dispatcher
            ElseIf _detail IsNot Nothing Then
                dispatcher = _detail.Dispatcher
            ElseIf _progressBar IsNot Nothing Then
                dispatcher = _progressBar.Dispatcher
            ElseIf _statusText IsNot Nothing Then
                dispatcher = _statusText.Dispatcher
            End If

            ' CheckAccess is true on the UI thread, where the action runs directly instead of
            ' going through the dispatcher queue.
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action.Invoke()
            Else
                dispatcher.Invoke(action)
            End If
        End Sub

    End Class
End Namespace
