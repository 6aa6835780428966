' Shows a password generator in a panel that slides in from the right and lets the user either
' copy a generated password or pass it to listeners through PasswordSelected. ShowGenerator
' creates one PasswordToolsView on first use, then resets and clears it on each opening before
' animating in. The generator's availability event decides whether the action buttons are enabled.
' Closing clears sensitive content and starts the exit animation; only when that animation
' completes does the control collapse and raise Closed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

''' <summary>
''' Carries the chosen password to PasswordSelected subscribers.
''' </summary>
Public NotInheritable Class PasswordSelectedEventArgs
    Inherits EventArgs

    Public Sub New(selectedPassword As String)
        Me.Password = selectedPassword
    End Sub

    Public ReadOnly Property Password As String

End Class

Public Class PasswordGeneratorSliderView
    Inherits UserControl

    Public Event PasswordSelected As EventHandler(Of PasswordSelectedEventArgs)
    Public Event Closed As EventHandler

    ''' <summary>
    ''' The horizontal offset the panel opens from and closes to, so it starts and ends off to the
    ''' right.
    ''' </summary>
    Private Const PanelSlideDistance As Double = 1000.0

    ''' <summary>
    ''' True from the start of the close animation until its Completed handler runs; it blocks
    ''' reopening and a second close in between.
    ''' </summary>
    Private _isClosing As Boolean
    Private _generator As PasswordToolsView

    Public Sub New()
        InitializeComponent()
        UpdateActionAvailability()
    End Sub

    Public Sub ShowGenerator()
        If Visibility = Visibility.Visible OrElse _isClosing Then Return

        ' The generator is created and its handler attached only once, so repeated openings never
        ' add the handler twice.
        If _generator Is Nothing Then
            _generator = New PasswordToolsView()
            AddHandler _generator.GeneratedPasswordAvailabilityChanged, AddressOf Generator_AvailabilityChanged
            _generator.ConfigureForSlider()
            GeneratorHost.Content = _generator
        End If

        _generator.PrepareForSliderReuse()
        _generator.ClearSensitiveContent()
        ' This prompt stays unless UpdateActionAvailability finds that a password is already
        ' available.
        txtActionStatus.Text = "Bitte zuerst ein Passwort generieren."
        UpdateActionAvailability()
        Visibility = Visibility.Visible

        Dim openAnimation = New DoubleAnimation With {
            .From = PanelSlideDistance,
            .To = 0.0,
            .Duration = New Duration(TimeSpan.FromMilliseconds(245.0)),
            .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut}
        }
        SlideTransform.BeginAnimation(TranslateTransform.XProperty, openAnimation)
        btnCancel.Focus()
    End Sub

    Private Sub Generator_AvailabilityChanged(sender As Object, e As EventArgs)
        UpdateActionAvailability()
    End Sub

    Private Sub UpdateActionAvailability()
        Dim canUseGeneratedPassword = _generator IsNot Nothing AndAlso _generator.HasGeneratedPassword
        btnCopyGenerated.IsEnabled = canUseGeneratedPassword
        btnInsertGenerated.IsEnabled = canUseGeneratedPassword

        ' Nothing resets the text when availability turns false; ShowGenerator sets the prompt
        ' itself.
        If canUseGeneratedPassword Then
            txtActionStatus.Text = "Das Passwort ist bereit – kopieren oder direkt übernehmen."
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        CloseSlider()
    End Sub

    Private Sub Copy_Click(sender As Object, e As RoutedEventArgs)
        If _generator IsNot Nothing AndAlso _generator.TryCopyGeneratedPassword() Then
            txtActionStatus.Text = "Passwort kopiert. Die Zwischenablage bleibt nach dem Schließen erhalten."
        End If
    End Sub

    Private Sub Insert_Click(sender As Object, e As RoutedEventArgs)
        Dim generatedPassword As String = String.Empty
        ' The Finally block closes the slider even if a PasswordSelected handler throws, and the
        ' exception still propagates.
        If _generator IsNot Nothing AndAlso _generator.TryGetGeneratedPassword(generatedPassword) Then
            Try
                RaiseEvent PasswordSelected(Me, New PasswordSelectedEventArgs(generatedPassword))
            Finally
                CloseSlider()
            End Try
        End If
    End Sub

    Private Sub CloseSlider()
        If Visibility <> Visibility.Visible OrElse _isClosing Then Return

        ' Closing is refused while generation is running, so the user must close again afterwards.
        If _generator IsNot Nothing AndAlso _generator.IsGenerating Then
            txtActionStatus.Text = "Bitte warten, bis die Generierung abgeschlossen ist."
            Return
        End If

        _isClosing = True
        If _generator IsNot Nothing Then _generator.ClearSensitiveContent()

        Dim closeAnimation = New DoubleAnimation With {
            .From = 0.0,
            .To = PanelSlideDistance,
            .Duration = New Duration(TimeSpan.FromMilliseconds(210.0)),
            .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseIn}
        }
        ' The control collapses and raises Closed only here, after the slide-out finishes.
        AddHandler closeAnimation.Completed, AddressOf CloseAnimation_Completed
        SlideTransform.BeginAnimation(TranslateTransform.XProperty, closeAnimation)
    End Sub

    Private Sub CloseAnimation_Completed(sender As Object, e As EventArgs)
        Visibility = Visibility.Collapsed
        _isClosing = False
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

    Private Sub Slider_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        If _generator IsNot Nothing Then
            ' Unloading does not go through CloseSlider, so any pending generation is discarded
            ' here.
            _generator.DiscardPendingGeneration()
        End If
    End Sub

End Class
