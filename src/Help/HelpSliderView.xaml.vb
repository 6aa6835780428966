' Shows a slide-in help drawer that loads an article from JSON and renders it in one of two modes,
' basic help or technical background. ShowHelp loads the topic, resets to basic mode, renders it
' through UpdateArticle and slides the drawer in from its right edge. Mode_Click flips _technical
' and renders again. Closing by button or Escape disables the drawer, slides it out and raises
' Closed, while collapsing waits for the slide to end. IO, access and JSON errors are caught and
' produce a substitute topic whose body names the path and the reason.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Namespace Help
Public Class HelpSliderView

    ''' <summary>
    ''' Set by ShowHelp and never Nothing afterwards, because LoadTopic always returns a topic.
    ''' UpdateArticle reads it without a null check, so ShowHelp must run first.
    ''' </summary>
    Private _topic As HelpTopic
    ''' <summary>
    ''' Logical open state, which differs from Visibility while the drawer slides out. Reopening
    ''' during the slide sets it back to True, so the pending collapse is skipped.
    ''' </summary>
    Private _isOpen As Boolean
    ''' <summary>
    ''' True shows the deep-dive blocks. ShowHelp resets it to False for every topic.
    ''' </summary>
    Private _technical As Boolean

    ''' <summary>
    ''' Raised when closing starts, before the slide-out animation finishes.
    ''' </summary>
    Public Event Closed As EventHandler

    ''' <summary>
    ''' Contract for a help article. Blocks take precedence over Body, and DeepDiveBlocks over
    ''' DeepDive, as decided by GetBlocks.
    ''' </summary>
    <DataContract>
    Private NotInheritable Class HelpTopic

        <DataMember(Name:="title")>
        Public Property Title As String

        <DataMember(Name:="body")>
        Public Property Body As String

        <DataMember(Name:="blocks")>
        Public Property Blocks As HelpBlock()

        <DataMember(Name:="deepDiveEnabled")>
        Public Property DeepDiveEnabled As Boolean

        <DataMember(Name:="deepDive")>
        Public Property DeepDive As String

        <DataMember(Name:="deepDiveBlocks")>
        Public Property DeepDiveBlocks As HelpBlock()

    End Class

    ''' <summary>
    ''' One rendered block. Only Text is checked by this code, and blocks with blank Text are
    ''' dropped.
    ''' </summary>
    <DataContract>
    Public NotInheritable Class HelpBlock

        <DataMember(Name:="kind")>
        Public Property Kind As String

        <DataMember(Name:="title")>
        Public Property Title As String

        <DataMember(Name:="text")>
        Public Property Text As String

    End Class

    ''' <summary>
    ''' May be called while the drawer is open; the slide then starts from the current offset
    ''' instead of off-screen.
    ''' </summary>
    Public Sub ShowHelp(relativeJsonPath As String)
        _topic = LoadTopic(relativeJsonPath)
        _technical = False
        UpdateArticle()

        Dim wasOpen = Visibility = Visibility.Visible
        _isOpen = True
        Visibility = Visibility.Visible
        Drawer.IsEnabled = True
        ' A collapsed element has an ActualWidth of 0, so layout must run before the width is read
        ' as the slide distance.
        UpdateLayout()
        ' For a closed drawer 400 wide, X animates from 400 to 0. An already open drawer resting
        ' at 0 goes from 0 to 0.
        AnimateSlide(If(wasOpen, SlideOffset.X, Drawer.ActualWidth), 0)
        CloseButton.Focus()
    End Sub

    Private Shared Function LoadTopic(relativeJsonPath As String) As HelpTopic
        Try
            ' The trailing separator stops a sibling folder such as "HelpExtra" from passing the
            ' prefix check below.
            Dim helpRoot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Help") & Path.DirectorySeparatorChar
            ' GetFullPath resolves ".." segments, so "..\x.json" ends outside helpRoot and is
            ' rejected.
            Dim fullPath = Path.GetFullPath(Path.Combine(helpRoot, relativeJsonPath))
            If Not fullPath.StartsWith(helpRoot, StringComparison.OrdinalIgnoreCase) Then
                Return LoadError(relativeJsonPath, "Der Pfad liegt außerhalb des Hilfeordners.")
            End If
            Dim resourcePath As String
            Dim resource As System.Windows.Resources.StreamResourceInfo

            ' A file on disk takes precedence over a resource compiled into the assembly.
            If File.Exists(fullPath) Then
                Using stream = File.OpenRead(fullPath)
                    Return ReadTopic(stream, relativeJsonPath)
                End Using
            End If

            resourcePath = GetType(HelpSliderView).Assembly.GetName().Name
            ' Builds a pack URI of the form "/AssemblyName;component/Help/<path>" for a resource
            ' embedded in this assembly.
            resource = Application.GetResourceStream(New Uri("/" & resourcePath & ";component/Help/" & relativeJsonPath, UriKind.Relative))

            If resource IsNot Nothing Then
                Using stream = resource.Stream
                    Return ReadTopic(stream, relativeJsonPath)
                End Using
            End If
        Catch ex As IOException
            Return LoadError(relativeJsonPath, "Die Datei konnte nicht geladen werden. Prüfe den Pfad und die Buildaktion.")
        Catch ex As UnauthorizedAccessException
            Return LoadError(relativeJsonPath, "Die Datei konnte nicht gelesen werden. Prüfe die Dateiberechtigungen.")
        Catch ex As SerializationException
            Return LoadError(relativeJsonPath, "Die Datei enthält ungültiges JSON oder unpassende Feldtypen.")
        End Try

        ' Reached when neither the disk file nor the resource produced a stream.
        Return LoadError(relativeJsonPath, "Die Datei wurde nicht gefunden. Prüfe den Pfad und die Buildaktion.")
    End Function

    Private Shared Function ReadTopic(input As Stream, relativeJsonPath As String) As HelpTopic
        ' The reader detects a byte order mark, and leaveOpen keeps the caller's stream for the
        ' caller's Using to dispose. Re-encoding the text as plain UTF-8 bytes lets UTF-16 or
        ' BOM-prefixed files reach the serializer uniformly.
        Using reader As New StreamReader(input, Encoding.UTF8, True, 1024, True)
            Using jsonStream As New MemoryStream(Encoding.UTF8.GetBytes(reader.ReadToEnd()))
                Dim topic = CType(New DataContractJsonSerializer(GetType(HelpTopic)).ReadObject(jsonStream), HelpTopic)
                ' The deep dive is optional, but a title and at least one usable basic block are
                ' required. Anything else becomes an error topic.
                If topic IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(topic.Title) AndAlso
                   GetBlocks(topic.Blocks, topic.Body).Length > 0 Then
                    Return topic
                End If
            End Using
        End Using

        Return LoadError(relativeJsonPath, "Der Artikel benötigt einen Titel und mindestens einen Textblock.")
    End Function

    ''' <summary>
    ''' The error topic has no blocks and DeepDiveEnabled stays False, so Body becomes the only
    ''' block and the mode footer is hidden.
    ''' </summary>
    Private Shared Function LoadError(relativeJsonPath As String, reason As String) As HelpTopic
        Return New HelpTopic With {
            .Title = "Hilfetext nicht verfügbar",
            .Body = "Help/" & relativeJsonPath & Environment.NewLine & Environment.NewLine & reason
        }
    End Function

    ''' <summary>
    ''' Re-applies every mode-dependent colour, text and item source. It runs on each load and each
    ''' mode toggle.
    ''' </summary>
    Private Sub UpdateArticle()
        Drawer.Background = If(_technical,
                               New SolidColorBrush(Color.FromRgb(26, 32, 54)),
                               New SolidColorBrush(Color.FromRgb(20, 34, 40)))
        Drawer.BorderBrush = If(_technical,
                                New SolidColorBrush(Color.FromRgb(75, 87, 132)),
                                New SolidColorBrush(Color.FromRgb(53, 95, 91)))
        ModeLabel.Foreground = If(_technical,
                                  New SolidColorBrush(Color.FromRgb(173, 185, 229)),
                                  New SolidColorBrush(Color.FromRgb(145, 197, 185)))

        ModeLabel.Text = If(_technical, "Technischer Hintergrund", "Hilfe")
        ArticleTitle.Text = _topic.Title
        ' Computed even in basic mode, because footer visibility depends on it.
        Dim deepDiveBlocks = GetBlocks(_topic.DeepDiveBlocks, _topic.DeepDive)
        ArticleBlocks.ItemsSource = If(_technical, deepDiveBlocks, GetBlocks(_topic.Blocks, _topic.Body))
        ' Without this footer the user cannot enter technical mode, so it is shown only when the
        ' flag is set and there is deep-dive content.
        ModeFooter.Visibility = If(_topic.DeepDiveEnabled AndAlso deepDiveBlocks.Length > 0, Visibility.Visible, Visibility.Collapsed)
        If _technical Then
            ModeButtonTitle.Text = "Zurück zur Hilfe"
            ModeButtonSubtitle.Text = "Bedienhinweise wieder anzeigen"
            ModeButtonArrow.Text = "←"
            ModeButton.Background = New SolidColorBrush(Color.FromRgb(30, 36, 61))
            ModeButton.BorderBrush = New SolidColorBrush(Color.FromRgb(82, 98, 151))
            ModeButtonIconBox.Background = New SolidColorBrush(Color.FromRgb(37, 45, 76))
            ModeButtonIconBox.BorderBrush = New SolidColorBrush(Color.FromRgb(91, 108, 164))
            ModeButtonSubtitle.Foreground = New SolidColorBrush(Color.FromRgb(173, 185, 229))
            ModeButtonArrow.Foreground = New SolidColorBrush(Color.FromRgb(184, 194, 234))
        Else
            ModeButtonTitle.Text = "Technischer Hintergrund"
            ModeButtonSubtitle.Text = "Wie & warum funktioniert das?"
            ModeButtonArrow.Text = "→"
            ModeButton.Background = New SolidColorBrush(Color.FromRgb(20, 43, 45))
            ModeButton.BorderBrush = New SolidColorBrush(Color.FromRgb(62, 112, 105))
            ModeButtonIconBox.Background = New SolidColorBrush(Color.FromRgb(23, 58, 56))
            ModeButtonIconBox.BorderBrush = New SolidColorBrush(Color.FromRgb(70, 123, 114))
            ModeButtonSubtitle.Foreground = New SolidColorBrush(Color.FromRgb(156, 201, 193))
            ModeButtonArrow.Foreground = New SolidColorBrush(Color.FromRgb(167, 226, 213))
        End If
        ModeButtonTitle.Foreground = New SolidColorBrush(Color.FromRgb(242, 250, 248))
        ' The accessible name describes the action the button will perform, not the current mode.
        AutomationProperties.SetName(ModeButton, If(_technical, "Zurück zur Hilfe", "Technischen Hintergrund öffnen"))
        ' New content starts at the top rather than at the previous scroll position.
        ArticleScroll.ScrollToTop()
    End Sub

    ''' <summary>
    ''' Example: blocks {Nothing, Text " "} with fallback "Hi" filters down to nothing and returns
    ''' one block with Text "Hi". Null blocks with a blank fallback return an empty array.
    ''' </summary>
    Private Shared Function GetBlocks(blocks As HelpBlock(), fallback As String) As HelpBlock()
        If blocks IsNot Nothing Then
            Dim validBlocks = blocks.Where(Function(block) block IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(block.Text)).ToArray()
            If validBlocks.Length > 0 Then Return validBlocks
        End If
        If String.IsNullOrWhiteSpace(fallback) Then Return Array.Empty(Of HelpBlock)()
        Return New HelpBlock() {New HelpBlock With {.Text = fallback}}
    End Function

    Private Sub AnimateSlide(fromX As Double, toX As Double)
        ' Clears any running animation and sets the base value to the target. Because the
        ' animation uses FillBehavior.Stop, X then rests at toX when it ends.
        SlideOffset.BeginAnimation(TranslateTransform.XProperty, Nothing)
        SlideOffset.X = toX
        ' When system client-area animation is off, the drawer jumps to the target and collapses
        ' at once if closing.
        If Not SystemParameters.ClientAreaAnimation Then
            If Not _isOpen Then Visibility = Visibility.Collapsed
            Return
        End If

        Dim animation As New DoubleAnimation(fromX, toX, TimeSpan.FromMilliseconds(220)) With {
            .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut},
            .FillBehavior = FillBehavior.Stop
        }

        ' The handler checks _isOpen again because ShowHelp may reopen the drawer during the 220
        ' ms slide.
        If Not _isOpen Then
            AddHandler animation.Completed, Sub()
                                                If Not _isOpen Then Visibility = Visibility.Collapsed
                                            End Sub
        End If

        SlideOffset.BeginAnimation(TranslateTransform.XProperty, animation)
    End Sub

    Private Sub Mode_Click(sender As Object, e As RoutedEventArgs)
        _technical = Not _technical
        UpdateArticle()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        CloseHelp()
    End Sub

    Private Sub Slider_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' PreviewKeyDown tunnels, so Escape is caught before focused child controls see it.
        ' Handled stops further routing.
        If _isOpen AndAlso e.Key = Key.Escape Then
            e.Handled = True
            CloseHelp()
        End If
    End Sub

    Private Sub CloseHelp()
        ' Prevents a repeated Escape or click from raising Closed twice.
        If Not _isOpen Then Return
        _isOpen = False
        Drawer.IsEnabled = False
        ' Starts from the current offset, so closing in the middle of the opening slide continues
        ' smoothly.
        AnimateSlide(SlideOffset.X, Drawer.ActualWidth)
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Stops any animation and hides the drawer immediately without raising Closed.
    ''' </summary>
    Private Sub Slider_Unloaded(sender As Object, e As RoutedEventArgs)
        _isOpen = False
        SlideOffset.BeginAnimation(TranslateTransform.XProperty, Nothing)
        Visibility = Visibility.Collapsed
    End Sub

End Class
End Namespace
