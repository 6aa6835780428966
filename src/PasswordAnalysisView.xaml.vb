' Code-behind for a password analysis view: every edit in the masked or the plain-text input is
' passed to PasswordAnalysisHelper.Analyze, and the result fills the rating, score,
' character-class, entropy and list controls. The shared flag _isSyncingPassword guards the two
' input boxes while one is copied into the other, so the mirror write does not re-enter the change
' handlers. ResetView fills the controls with placeholder texts at construction and on clearing,
' and ApplyResult falls back to it for a null result. Help buttons open a slider with a JSON help
' path, and focus returns to the pressing button when the slider closes.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports WPFLernenUI.Heimdall.Helpers
Imports WPFLernenUI.Heimdall.Help

Partial Public Class PasswordAnalysisView

    ''' <summary>
    ''' True only while code writes one input box into the other. The change handlers check it and
    ''' return at once, so a programmatic copy neither echoes back nor triggers a second analysis.
    ''' </summary>
    Private _isSyncingPassword As Boolean = False
    ''' <summary>
    ''' Set by OpenContextHelp so the slider's Closed handler can return focus. It becomes Nothing
    ''' when the sender was not a Button, and closing then moves no focus.
    ''' </summary>
    Private _lastHelpButton As Button

    ''' <summary>
    ''' Shared by the four help click handlers, which differ only in the relative JSON path they
    ''' pass to the slider.
    ''' </summary>
    Private Sub OpenContextHelp(sender As Object, relativeJsonPath As String)
        _lastHelpButton = TryCast(sender, Button)

        PasswordAnalysisHelpSlider.ShowHelp(relativeJsonPath)
    End Sub

    Private Sub InputHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordAnalysis/PasswortPruefen.json")
    End Sub

    Private Sub RatingHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordAnalysis/Gesamtbewertung.json")
    End Sub

    Private Sub FindingsHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordAnalysis/StrukturenUndBefunde.json")
    End Sub

    Private Sub RecommendationsHelp_Click(sender As Object, e As RoutedEventArgs)
        OpenContextHelp(sender, "PasswordAnalysis/Empfehlungen.json")
    End Sub

    Private Sub PasswordAnalysisHelpSlider_Closed(sender As Object, e As EventArgs)
        If _lastHelpButton IsNot Nothing Then
            _lastHelpButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first because the tooltip, version and reset steps use the
    ''' named controls it creates. ResetView gives the view placeholder content before any input
    ''' arrives.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ConfigureToolTips()
        UpdateFooterVersion()
        ResetView()

        AddHandler Me.Loaded, AddressOf PasswordAnalysisView_Loaded
    End Sub

    ''' <summary>
    ''' The handler removes itself, so the warm-up runs only on the first Loaded event even if WPF
    ''' raises Loaded again. WarmUp runs on a thread-pool task to keep the UI thread free, and its
    ''' task is not awaited here.
    ''' </summary>
    Private Sub PasswordAnalysisView_Loaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler Me.Loaded, AddressOf PasswordAnalysisView_Loaded
        Task.Run(Sub() PasswordAnalysisDatabaseV1.WarmUp())
    End Sub

    Private Sub btnAnalyze_Click(sender As Object, e As RoutedEventArgs)
        AnalyzeCurrentPassword()
    End Sub

    Private Sub pwdInput_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isSyncingPassword Then Exit Sub

        ' IsChecked is a nullable Boolean and the null-conditional yields Nothing when the
        ' checkbox field is not set. Comparing with True then counts as False, so mirroring
        ' happens only when plain text is definitely shown.
        If chkShowPassword?.IsChecked = True Then
            _isSyncingPassword = True
            txtVisiblePassword.Text = pwdInput.Password
            _isSyncingPassword = False
        End If

        AnalyzeCurrentPassword()
    End Sub

    Private Sub txtVisiblePassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isSyncingPassword Then Exit Sub

        If chkShowPassword?.IsChecked = True Then
            _isSyncingPassword = True
            pwdInput.Password = txtVisiblePassword.Text
            _isSyncingPassword = False
        End If

        AnalyzeCurrentPassword()
    End Sub

    ''' <summary>
    ''' Copies the masked text into the visible box before swapping visibility. The flag stops the
    ''' resulting TextChanged from re-analysing, so toggling alone starts no new analysis.
    ''' </summary>
    Private Sub chkShowPassword_Checked(sender As Object, e As RoutedEventArgs)
        _isSyncingPassword = True
        txtVisiblePassword.Text = pwdInput.Password
        txtVisiblePassword.Visibility = Visibility.Visible
        pwdInput.Visibility = Visibility.Collapsed
        _isSyncingPassword = False
    End Sub

    ''' <summary>
    ''' Mirror of the Checked handler: the visible text goes back into the masked box under the
    ''' guard, then the masked box is shown again.
    ''' </summary>
    Private Sub chkShowPassword_Unchecked(sender As Object, e As RoutedEventArgs)
        _isSyncingPassword = True
        pwdInput.Password = txtVisiblePassword.Text
        pwdInput.Visibility = Visibility.Visible
        txtVisiblePassword.Visibility = Visibility.Collapsed
        _isSyncingPassword = False
    End Sub

    ''' <summary>
    ''' Both boxes are cleared under the flag so neither change handler analyses the empty text.
    ''' ResetView then shows the placeholders instead.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        _isSyncingPassword = True
        pwdInput.Clear()
        txtVisiblePassword.Clear()
        _isSyncingPassword = False
        ResetView()
        pwdInput.Focus()
    End Sub

    ''' <summary>
    ''' Nothing is copied for an empty input. The status text stays only until the next ApplyResult
    ''' or ResetView overwrites it.
    ''' </summary>
    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        Dim currentPassword = GetCurrentPassword()
        If Not String.IsNullOrEmpty(currentPassword) Then
            Clipboard.SetText(currentPassword)
            txtFooterStatus.Text = "Passwort in die Zwischenablage kopiert."
        End If
    End Sub

    Private Sub AnalyzeCurrentPassword()
        Dim result = PasswordAnalysisHelper.Analyze(GetCurrentPassword())
        ApplyResult(result)
    End Sub

    ''' <summary>
    ''' Reads from whichever box the checkbox state makes visible, so the analysed and copied text
    ''' matches what the user edits.
    ''' </summary>
    Private Function GetCurrentPassword() As String
        If chkShowPassword?.IsChecked = True Then
            Return txtVisiblePassword.Text
        End If

        Return pwdInput.Password
    End Function

    Private Sub ApplyResult(result As PasswordAnalysisResult)
        If result Is Nothing Then
            ResetView()
            Exit Sub
        End If

        txtRating.Text = result.Rating
        txtRating.Foreground = GetRatingBrush(result.Score)
        prgScore.Value = result.Score
        txtScoreText.Text = $"{result.Score} von 100 Punkten"
        txtAttackHint.Text = result.AttackTimeHint
        txtLength.Text = $"{result.Length} Zeichen"
        txtUppercase.Text = BoolText(result.HasUppercase)
        txtLowercase.Text = BoolText(result.HasLowercase)
        txtNumbers.Text = BoolText(result.HasNumbers)
        txtSymbols.Text = BoolText(result.HasSymbols)
        txtEntropy.Text = $"{result.EntropyText} ({Math.Round(result.EstimatedEntropy, 1)} Bit)"
        txtPatternCount.Text = result.DetectedPatterns.Count.ToString()

        ' Counts the four class flags, for example "Abc1" has upper, lower and digits but no
        ' symbol, giving "3 von 4".
        Dim classCount = 0
        If result.HasUppercase Then classCount += 1
        If result.HasLowercase Then classCount += 1
        If result.HasNumbers Then classCount += 1
        If result.HasSymbols Then classCount += 1
        txtCharacterClassCount.Text = $"{classCount} von 4"

        Dim hasWarnings = result.Warnings.Count > 0
        bdWarningAccent.Visibility = If(hasWarnings, Visibility.Visible, Visibility.Collapsed)
        txtFooterStatus.Text = If(hasWarnings, $"{result.Warnings.Count} sicherheitsrelevante Befunde erkannt.", "Keine kritischen Befunde erkannt.")

        ' Assigning Nothing first makes every list rebind, because setting ItemsSource to the same
        ' list reference again would not count as a change and would not regenerate the items.
        lstPatterns.ItemsSource = Nothing
        lstWarnings.ItemsSource = Nothing
        lstSuggestions.ItemsSource = Nothing

        ' Each empty result list is replaced by a one-item placeholder list, so none of the three
        ' boxes is ever shown blank.
        If result.DetectedPatterns.Count > 0 Then
            lstPatterns.ItemsSource = result.DetectedPatterns
        Else
            lstPatterns.ItemsSource = New List(Of String) From {"Keine auffälligen Muster erkannt."}
        End If

        If result.Warnings.Count > 0 Then
            lstWarnings.ItemsSource = result.Warnings
        Else
            lstWarnings.ItemsSource = New List(Of String) From {"Keine kritischen Warnungen."}
        End If

        If result.Suggestions.Count > 0 Then
            lstSuggestions.ItemsSource = result.Suggestions
        Else
            lstSuggestions.ItemsSource = New List(Of String) From {"Keine weiteren Hinweise."}
        End If
    End Sub

    ''' <summary>
    ''' Used at construction, on Clear and for a null analysis result. The class count shows "0 von
    ''' 4" while the other detail fields show "-".
    ''' </summary>
    Private Sub ResetView()
        txtRating.Text = "Keine Eingabe"
        txtRating.Foreground = TryFindBrush("BrushTextPrimary")
        prgScore.Value = 0
        txtScoreText.Text = "0 von 100 Punkten"
        txtAttackHint.Text = "Keine Bewertung"
        txtLength.Text = "-"
        txtUppercase.Text = "-"
        txtLowercase.Text = "-"
        txtNumbers.Text = "-"
        txtSymbols.Text = "-"
        txtEntropy.Text = "-"
        txtPatternCount.Text = "-"
        txtCharacterClassCount.Text = "0 von 4"
        bdWarningAccent.Visibility = Visibility.Collapsed
        txtFooterStatus.Text = "Bereit für die Analyse."

        lstPatterns.ItemsSource = New List(Of String) From {"Keine Analyse durchgeführt."}
        lstWarnings.ItemsSource = New List(Of String) From {"Keine Analyse durchgeführt."}
        lstSuggestions.ItemsSource = New List(Of String) From {"Passwort eingeben, um die Analyse zu starten."}
    End Sub

    Private Function BoolText(value As Boolean) As String
        Return If(value, "Ja", "Nein")
    End Function

    ''' <summary>
    ''' Both input boxes get the same tooltip because only one of them is visible at a time.
    ''' </summary>
    Private Sub ConfigureToolTips()
        SetHeimdallToolTip(pwdInput, "Passwort analysieren", "Das eingegebene Passwort wird direkt ausgewertet. Die Analyse beginnt automatisch während der Eingabe.")
        SetHeimdallToolTip(txtVisiblePassword, "Passwort analysieren", "Das eingegebene Passwort wird direkt ausgewertet. Die Analyse beginnt automatisch während der Eingabe.")
        SetHeimdallToolTip(chkShowPassword, "Passwort anzeigen", "Zeigt das eingegebene Passwort als Klartext an. Deaktiviere die Option, um die Eingabe wieder zu verdecken.")
        SetHeimdallToolTip(btnCopy, "Passwort kopieren", "Kopiert das eingegebene Passwort in die Zwischenablage.")
        SetHeimdallToolTip(btnClear, "Eingabe leeren", "Entfernt das eingegebene Passwort und setzt die Analyseanzeige zurück.")
    End Sub

    ''' <summary>
    ''' Missing style keys give Nothing from TryCast, and the text blocks then keep their default
    ''' look. ShowOnDisabled lets the tooltip appear even when the control is disabled.
    ''' </summary>
    Private Sub SetHeimdallToolTip(element As FrameworkElement, title As String, text As String)
        If element Is Nothing Then Exit Sub

        Dim panel As New StackPanel()
        Dim titleBlock As New TextBlock With {.Text = title}
        Dim textBlock As New TextBlock With {.Text = text, .Margin = New Thickness(0, 6, 0, 0)}

        titleBlock.Style = TryCast(TryFindResource("TooltipTitle"), Style)
        textBlock.Style = TryCast(TryFindResource("TooltipText"), Style)

        panel.Children.Add(titleBlock)
        panel.Children.Add(textBlock)

        element.ToolTip = New ToolTip With {.Content = panel}
        ToolTipService.SetShowOnDisabled(element, True)
    End Sub

    Private Sub UpdateFooterVersion()
        If txtFooterVersion Is Nothing Then Exit Sub

        ' GetEntryAssembly can return Nothing, for example in a designer host, so the assembly
        ' containing this code is used instead.
        Dim versionAssembly As Assembly = Assembly.GetEntryAssembly()
        If versionAssembly Is Nothing Then
            versionAssembly = Assembly.GetExecutingAssembly()
        End If

        Dim assemblyVersion As Version = versionAssembly.GetName().Version

        txtFooterVersion.Text = If(assemblyVersion Is Nothing, "Heimdall", $"Heimdall V{FormatDisplayVersion(assemblyVersion)}")
    End Sub

    Private Shared Function FormatDisplayVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty

        Dim segments As New List(Of Integer) From {version.Major, version.Minor}
        If version.Build > 0 OrElse version.Revision > 0 Then
            segments.Add(Math.Max(0, version.Build))
        End If
        If version.Revision > 0 Then
            segments.Add(version.Revision)
        End If

        Return String.Join(".", segments)
    End Function

    ''' <summary>
    ''' The bands are below 20, 20–39, 40–59, 60–79, and 80 or more. For example, a score of 55
    ''' fails the first two checks and returns BrushTextSecondary.
    ''' </summary>
    Private Function GetRatingBrush(score As Integer) As Brush
        If score < 20 Then Return TryFindBrush("BrushDanger")
        If score < 40 Then Return TryFindBrush("BrushDangerHover")
        If score < 60 Then Return TryFindBrush("BrushTextSecondary")
        If score < 80 Then Return TryFindBrush("BrushAccent")

        Return TryFindBrush("BrushAccentHover")
    End Function

    ''' <summary>
    ''' Falls back to white when the key is missing or is not a Brush, so callers never assign a
    ''' Nothing foreground.
    ''' </summary>
    Private Function TryFindBrush(key As String) As Brush
        Dim brush = TryCast(TryFindResource(key), Brush)
        Return If(brush, Brushes.White)
    End Function

End Class
