' Holds the settings for one dialog, and Normalize turns incomplete or inconsistent settings into
' a usable set before display. Normalize works in a fixed order: title and text fallbacks, pruning
' of custom buttons, clamping of the countdown, then resolving the default and cancel results, and
' last the countdown outcome. Each later step reads values that earlier steps settle. Normalize
' rewrites the properties in place, and this includes trimming captions on the caller's own button
' definitions.
Imports System.Windows

Namespace Dialogs
    Public NotInheritable Class HeimdallDialogOptions
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property DialogType As HeimdallDialogType = HeimdallDialogType.Information
        Public Property Buttons As HeimdallDialogButtons = HeimdallDialogButtons.OK
        Public Property CustomButtons As List(Of HeimdallDialogButtonDefinition) = New List(Of HeimdallDialogButtonDefinition)()
        Public Property DefaultResult As HeimdallDialogResult = HeimdallDialogResult.None
        Public Property CancelResult As HeimdallDialogResult = HeimdallDialogResult.None
        Public Property Details As String = String.Empty
        Public Property IsDetailsExpanded As Boolean
        Public Property ShowCopyDetailsButton As Boolean = True
        Public Property ShowDoNotAskAgain As Boolean
        Public Property DoNotAskAgainText As String = "Diese Meldung nicht mehr anzeigen"
        Public Property Owner As Window
        Public Property CountdownSeconds As Integer
        Public Property CountdownAction As HeimdallDialogCountdownAction = HeimdallDialogCountdownAction.None
        Public Property TimeoutResult As HeimdallDialogResult = HeimdallDialogResult.None
        Public Property ShowCountdownProgress As Boolean = True
        Public Property StopCountdownOnUserInput As Boolean = True
        Public Property PauseCountdownOnMouseOver As Boolean
        Public Property IsDestructiveAction As Boolean
        Public Property MinDialogWidth As Double = 520.0
        Public Property MaxDialogWidth As Double = 720.0

        ''' <summary>
        ''' Must run before the options are used. It replaces null strings with empty ones or
        ''' defaults, so later code needs no null checks on them.
        ''' </summary>
        Friend Sub Normalize()
            If String.IsNullOrWhiteSpace(Title) Then
                Title = GetDefaultTitle(DialogType)
            End If

            If Message Is Nothing Then
                Message = String.Empty
            End If

            ' Pruning must come before results are resolved, because HasCustomButtons picks the
            ' path and the custom path reads the last remaining button.
            NormalizeCustomButtons()

            If Details Is Nothing Then
                Details = String.Empty
            End If

            If String.IsNullOrWhiteSpace(DoNotAskAgainText) Then
                DoNotAskAgainText = "Diese Meldung nicht mehr anzeigen"
            End If

            If CountdownSeconds < 0 Then
                CountdownSeconds = 0
            End If

            ' ResolveCountdownSafety reads DefaultResult and CancelResult, so they have to be
            ' filled first.
            ResolveDefaultAndCancelResults()
            ResolveCountdownSafety()
        End Sub

        ''' <summary>
        ''' Fills only results still at None, so explicit choices survive. Example: YesNo with
        ''' nothing set gives Yes as default and No as cancel. A button set not named in a Case
        ''' leaves the result at None.
        ''' </summary>
        Private Sub ResolveDefaultAndCancelResults()
            If HasCustomButtons() Then
                ResolveCustomDefaultAndCancelResults()
                Return
            End If

            If DefaultResult = HeimdallDialogResult.None Then
                Select Case Buttons
                    Case HeimdallDialogButtons.OK, HeimdallDialogButtons.OKCancel
                        DefaultResult = HeimdallDialogResult.OK
                    Case HeimdallDialogButtons.YesNo, HeimdallDialogButtons.YesNoCancel
                        DefaultResult = HeimdallDialogResult.Yes
                    Case HeimdallDialogButtons.RetryCancel
                        DefaultResult = HeimdallDialogResult.Retry
                End Select
            End If

            If CancelResult = HeimdallDialogResult.None Then
                Select Case Buttons
                    Case HeimdallDialogButtons.OK
                        ' With a single OK button, dismissing the dialog still reports OK.
                        CancelResult = HeimdallDialogResult.OK
                    Case HeimdallDialogButtons.OKCancel, HeimdallDialogButtons.YesNoCancel, HeimdallDialogButtons.RetryCancel
                        CancelResult = HeimdallDialogResult.Cancel
                    Case HeimdallDialogButtons.YesNo
                        CancelResult = HeimdallDialogResult.No
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Called only when at least one button remains, so indexing the last entry is in range.
        ''' Example: buttons OK, No, Cancel give Cancel as default (the last button) and No as
        ''' cancel (the first Cancel or No found). Without any Cancel or No button, cancel equals
        ''' the default.
        ''' </summary>
        Private Sub ResolveCustomDefaultAndCancelResults()
            If DefaultResult = HeimdallDialogResult.None Then
                DefaultResult = CustomButtons(CustomButtons.Count - 1).Result
            End If

            If CancelResult = HeimdallDialogResult.None Then
                For Each button In CustomButtons
                    If button.Result = HeimdallDialogResult.Cancel OrElse button.Result = HeimdallDialogResult.No Then
                        CancelResult = button.Result
                        Return
                    End If
                Next

                CancelResult = DefaultResult
            End If
        End Sub

        Private Sub NormalizeCustomButtons()
            If CustomButtons Is Nothing Then
                CustomButtons = New List(Of HeimdallDialogButtonDefinition)()
                Return
            End If

            ' Walks backwards so RemoveAt does not shift indices still to be visited. Null
            ' entries, blank captions and None results are dropped, and the remaining captions are
            ' trimmed in place.
            For index = CustomButtons.Count - 1 To 0 Step -1
                Dim buttonDefinition = CustomButtons(index)

                If buttonDefinition Is Nothing OrElse
                   String.IsNullOrWhiteSpace(buttonDefinition.Caption) OrElse
                   buttonDefinition.Result = HeimdallDialogResult.None Then
                    CustomButtons.RemoveAt(index)
                    Continue For
                End If

                buttonDefinition.Caption = buttonDefinition.Caption.Trim()
            Next
        End Sub

        Friend Function HasCustomButtons() As Boolean
            Return CustomButtons IsNot Nothing AndAlso CustomButtons.Count > 0
        End Function

        ''' <summary>
        ''' Decides what an expired countdown does and stores the outcome in TimeoutResult. Zero
        ''' seconds switches the countdown off, and a positive countdown with no action closes the
        ''' dialog. Example: a destructive YesNo dialog with Yes and No, TriggerDefaultButton and 10
        ''' seconds. The candidate Yes is positive, so it becomes No and the action switches to
        ''' TriggerCancelButton.
        ''' </summary>
        Private Sub ResolveCountdownSafety()
            If CountdownSeconds <= 0 Then
                CountdownAction = HeimdallDialogCountdownAction.None
                Return
            End If

            If CountdownAction = HeimdallDialogCountdownAction.None Then
                CountdownAction = HeimdallDialogCountdownAction.CloseDialog
            End If

            Dim timeoutCandidate As HeimdallDialogResult

            Select Case CountdownAction
                Case HeimdallDialogCountdownAction.TriggerDefaultButton
                    timeoutCandidate = DefaultResult
                Case HeimdallDialogCountdownAction.TriggerCancelButton
                    timeoutCandidate = CancelResult
                ' CloseDialog and any other action use the given TimeoutResult, or the cancel
                ' result when none was set.
                Case Else
                    timeoutCandidate = TimeoutResult

                    If timeoutCandidate = HeimdallDialogResult.None Then
                        timeoutCandidate = CancelResult
                    End If
            End Select

            If IsDestructiveAction AndAlso IsPositiveResult(timeoutCandidate) Then
                timeoutCandidate = GetSafeFallbackResult()
                CountdownAction = HeimdallDialogCountdownAction.TriggerCancelButton
            End If

            TimeoutResult = timeoutCandidate
        End Sub

        ''' <summary>
        ''' Prefers a cancel result that is already Cancel or No. Otherwise it returns No for YesNo
        ''' buttons and Cancel for everything else, so an OK cancel result yields Cancel.
        ''' </summary>
        Private Function GetSafeFallbackResult() As HeimdallDialogResult
            If CancelResult = HeimdallDialogResult.Cancel OrElse CancelResult = HeimdallDialogResult.No Then
                Return CancelResult
            End If

            If Buttons = HeimdallDialogButtons.YesNo Then
                Return HeimdallDialogResult.No
            End If

            Return HeimdallDialogResult.Cancel
        End Function

        ''' <summary>
        ''' OK, Yes and Retry count as confirming. Every other result, None included, does not.
        ''' </summary>
        Private Shared Function IsPositiveResult(result As HeimdallDialogResult) As Boolean
            Return result = HeimdallDialogResult.OK OrElse
                   result = HeimdallDialogResult.Yes OrElse
                   result = HeimdallDialogResult.Retry
        End Function

        ''' <summary>
        ''' Titles are German. Information covers its own type and any type not listed.
        ''' </summary>
        Private Shared Function GetDefaultTitle(dialogKind As HeimdallDialogType) As String
            Select Case dialogKind
                Case HeimdallDialogType.Success
                    Return "Erfolgreich"
                Case HeimdallDialogType.Warning
                    Return "Warnung"
                Case HeimdallDialogType.Error
                    Return "Fehler"
                Case HeimdallDialogType.Question
                    Return "Bestätigung"
                Case Else
                    Return "Information"
            End Select
        End Function
    End Class
End Namespace
