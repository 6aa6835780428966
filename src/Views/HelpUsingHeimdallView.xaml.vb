' Code-behind for a help view that shows a navigation tree beside a rich-text article viewer. On
' its first Loaded event it fetches the navigation once per AppDomain into shared fields,
' collapses every node, binds the tree, and opens either the article last picked in the session or
' the navigation's start article. Picking a tree node that has an article path records that path
' and loads the article through the content service. BuildDocument then turns the article's typed
' blocks into a FlowDocument by sending each block type to one Add helper. Load failures become a
' generated warning article built by the same code, so errors appear in the viewer instead of
' leaving the handler.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports WPFLernenUI.Heimdall.Views.Help

Namespace Views
Public Class HelpUsingHeimdallView

    ''' <summary>
    ''' One service per view instance; results that must outlive the instance are kept in the shared
    ''' fields instead.
    ''' </summary>
    Private ReadOnly _contentService As HelpContentService = New HelpContentService()
    ''' <summary>
    ''' Set to the shared session navigation when Loaded runs and Nothing before that.
    ''' </summary>
    Private _navigation As HelpNavigationDocument
    ''' <summary>
    ''' WPF raises Loaded again whenever the control is re-attached to the visual tree, so without
    ''' this flag the tree would be rebound and the article reloaded each time.
    ''' </summary>
    Private _isLoaded As Boolean

    ' AppDomain-weite Session-Kache, überleben Tab-Wechsel
    Private Shared _sessionNavigation As HelpNavigationDocument
    ''' <summary>
    ''' Holds only paths chosen in the tree, never the start article, so the start article keeps
    ''' being used until the user picks another one.
    ''' </summary>
    Private Shared _sessionArticle As String

    Private Sub HelpUsingHeimdallView_Loaded(sender As Object, e As RoutedEventArgs)

        If _isLoaded Then
            Exit Sub
        End If

        ' Set before the Try, so a failed load is not retried by a later Loaded event of this same
        ' instance.
        _isLoaded = True

        Try

            ' Navigation nur einmal pro Session laden
            If _sessionNavigation Is Nothing Then
                ' If LoadNavigation throws, the shared field stays Nothing and the next view
                ' instance tries again.
                _sessionNavigation = _contentService.LoadNavigation()
                ' Runs only when the navigation is first fetched, so IsExpanded values changed
                ' later on these shared nodes carry over to later instances.
                CollapseAllNodes(_sessionNavigation.Nodes)
            End If

            _navigation = _sessionNavigation

            HelpTree.ItemsSource = _navigation.Nodes

            ' Letzten Artikel wiederherstellen oder Startartikel laden
            If Not String.IsNullOrWhiteSpace(_sessionArticle) Then
                ' A remembered article takes priority; with neither a remembered article nor a
                ' start article, the viewer keeps whatever document it already has.
                ShowArticle(_sessionArticle)
            ElseIf Not String.IsNullOrWhiteSpace(_navigation.StartArticle) Then
                ShowArticle(_navigation.StartArticle)
            End If

        Catch ex As Exception

            ShowErrorDocument(
                "Hilfe konnte nicht geladen werden",
                ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Klappt Navigation beim Start standardmäßig ein, bis der Nutzer manuell aufklappt.
    ''' </summary>
    Private Sub CollapseAllNodes(nodes As IEnumerable(Of HelpNavigationNode))

        ' Nothing collections and Nothing entries are skipped, so incomplete navigation data does
        ' not stop the collapse.
        If nodes Is Nothing Then Exit Sub

        For Each node In nodes

            If node Is Nothing Then Continue For

            node.IsExpanded = False

            If node.Children IsNot Nothing AndAlso node.Children.Count > 0 Then
                ' Recurses once per nesting level, so every descendant is collapsed as well.
                CollapseAllNodes(node.Children)
            End If

        Next

    End Sub

    Private Sub HelpTree_SelectedItemChanged(
        sender As Object,
        e As RoutedPropertyChangedEventArgs(Of Object)
    )

        Dim selectedNode As HelpNavigationNode =
            TryCast(e.NewValue, HelpNavigationNode)

        ' A node without an article, such as a pure grouping node, leaves the current article on
        ' screen.
        If selectedNode Is Nothing Then Exit Sub

        If String.IsNullOrWhiteSpace(selectedNode.Article) Then
            Exit Sub
        End If

        ' Stored before loading, so even an article that fails to load is tried again the next
        ' time the view loads.
        _sessionArticle = selectedNode.Article
        ShowArticle(selectedNode.Article)

    End Sub

    Private Sub ShowArticle(relativePath As String)

        Try

            Dim article As HelpArticle = _contentService.LoadArticle(relativePath)

            ' The whole document is replaced, so the reader always sees exactly one article.
            ArticleViewer.Document = BuildDocument(article)

        Catch ex As Exception

            ' On failure the error article replaces the previous document instead of leaving stale
            ' content visible.
            ShowErrorDocument(
                "Hilfeartikel konnte nicht geladen werden",
                ex.Message)

        End Try

    End Sub

    Private Function BuildDocument(
        article As HelpArticle
    ) As FlowDocument

        Dim document As FlowDocument = New FlowDocument()
        document.PagePadding = New Thickness(0)
        ' An infinite column width keeps FlowDocument from splitting the text into several
        ' columns, so the article runs in one column across the viewer.
        document.ColumnWidth = Double.PositiveInfinity
        document.FontFamily = New FontFamily("Segoe UI")
        document.FontSize = 14
        document.Foreground = GetBrush(
            "BrushTextSecondary",
            Brushes.Gray
        )

        AddArticleHeader(document, article)

        For Each block In article.Blocks

            If block Is Nothing Then Continue For

            ' Types are matched ignoring case and surrounding spaces, and a Nothing type becomes
            ' an empty string that falls to Case Else. Example: " Warning " becomes "warning" and
            ' produces a warning callout.
            Select Case (If(block.Type, String.Empty)).Trim().ToLowerInvariant()

                Case "heading"

                    AddHeading(document, block.Title)

                Case "paragraph"

                    AddParagraph(document, block.Text)

                Case "steps"

                    AddSteps(document, block.Title, block.Items)

                Case "info"

                    AddCallout(document, block.Title, block.Text, False)

                Case "warning"

                    AddCallout(document, block.Title, block.Text, True)

                Case "deepdive"

                    AddDeepDive(document, block.Title, block.Text)

                Case "image"

                    AddImage(document, block.Source, block.Caption)

                Case Else

                    ' Unknown block types still show their Text as a plain paragraph; if that text
                    ' is blank, the block is dropped.
                    If Not String.IsNullOrWhiteSpace(block.Text) Then
                        AddParagraph(document, block.Text)
                    End If

            End Select

        Next

        Return document

    End Function

    Private Sub AddArticleHeader(
        document As FlowDocument,
        article As HelpArticle
    )

        ' The category is shown upper-cased, small and muted above the title, and only when it is
        ' not blank.
        If Not String.IsNullOrWhiteSpace(article.Category) Then

            Dim categoryParagraph As Paragraph =
                New Paragraph(New Run(article.Category.ToUpperInvariant()))

            categoryParagraph.Margin = New Thickness(0, 0, 0, 8)
            categoryParagraph.FontSize = 11
            categoryParagraph.FontWeight = FontWeights.SemiBold
            categoryParagraph.Foreground = GetBrush(
                "BrushTextMuted",
                Brushes.Gray
            )

            document.Blocks.Add(categoryParagraph)

        End If

        ' The title paragraph is always added, even when empty, so the header layout does not
        ' shift.
        Dim titleParagraph As Paragraph =
            New Paragraph(New Run(If(article.Title, String.Empty)))

        titleParagraph.Margin = New Thickness(0, 0, 0, 10)
        titleParagraph.FontSize = 26
        titleParagraph.FontWeight = FontWeights.SemiBold
        titleParagraph.Foreground = GetBrush(
            "BrushTextPrimary",
            Brushes.White
        )

        document.Blocks.Add(titleParagraph)

        If Not String.IsNullOrWhiteSpace(article.Intro) Then

            Dim introParagraph As Paragraph =
                New Paragraph(New Run(article.Intro))

            introParagraph.Margin = New Thickness(0, 0, 0, 24)
            introParagraph.LineHeight = 22
            introParagraph.Foreground = GetBrush(
                "BrushTextSecondary",
                Brushes.Gray
            )

            document.Blocks.Add(introParagraph)

        End If

    End Sub

    Private Sub AddHeading(
        document As FlowDocument,
        text As String
    )

        ' Blank headings add nothing, so AddSteps can pass an empty title without creating a gap.
        If String.IsNullOrWhiteSpace(text) Then Exit Sub

        Dim paragraph As Paragraph =
            New Paragraph(New Run(text))

        paragraph.Margin = New Thickness(0, 12, 0, 8)
        paragraph.FontSize = 17
        paragraph.FontWeight = FontWeights.SemiBold
        paragraph.Foreground = GetBrush(
            "BrushTextPrimary",
            Brushes.White
        )

        document.Blocks.Add(paragraph)

    End Sub

    Private Sub AddParagraph(
        document As FlowDocument,
        text As String
    )

        If String.IsNullOrWhiteSpace(text) Then Exit Sub

        Dim paragraph As Paragraph = New Paragraph()
        paragraph.Margin = New Thickness(0, 0, 0, 14)
        paragraph.LineHeight = 22
        paragraph.Foreground = GetBrush(
            "BrushTextSecondary",
            Brushes.Gray
        )

        ' Text goes through AddMultilineText so that line breaks in the source survive in the flow
        ' layout.
        AddMultilineText(paragraph, text)

        document.Blocks.Add(paragraph)

    End Sub

    Private Sub AddSteps(
        document As FlowDocument,
        title As String,
        items As List(Of String)
    )

        If Not String.IsNullOrWhiteSpace(title) Then
            AddHeading(document, title)
        End If

        ' A title with no items still produces its heading, with no empty list below it.
        If items Is Nothing OrElse items.Count = 0 Then
            Exit Sub
        End If

        Dim stepsList As List = New List()
        stepsList.MarkerStyle = TextMarkerStyle.Decimal
        stepsList.Margin = New Thickness(22, 0, 0, 18)
        stepsList.Foreground = GetBrush(
            "BrushTextSecondary",
            Brushes.Gray
        )

        For Each itemText In items

            ' Blank items are skipped. Decimal markers number the list items actually added, so
            ' ["A", "", "B"] renders as 1. A and 2. B with no gap.
            If String.IsNullOrWhiteSpace(itemText) Then
                Continue For
            End If

            Dim paragraph As Paragraph =
                New Paragraph(New Run(itemText))

            paragraph.Margin = New Thickness(4, 2, 0, 6)
            paragraph.LineHeight = 22

            stepsList.ListItems.Add(New ListItem(paragraph))

        Next

        document.Blocks.Add(stepsList)

    End Sub

    ''' <summary>
    ''' A callout is a bordered panel of TextBlocks hosted in a BlockUIContainer. isWarning switches
    ''' the title and border to the warning brush, falling back to dark orange.
    ''' </summary>
    Private Sub AddCallout(
        document As FlowDocument,
        title As String,
        text As String,
        isWarning As Boolean
    )

        Dim content As Panel = New StackPanel()

        If Not String.IsNullOrWhiteSpace(title) Then

            content.Children.Add(
                New TextBlock With {
                    .Text = title,
                    .FontSize = 14,
                    .FontWeight = FontWeights.SemiBold,
                    .Foreground = GetBrush(
                        If(isWarning, "BrushOperationWarning", "BrushTextPrimary"),
                        If(isWarning, Brushes.DarkOrange, Brushes.White)
                    )
                }
            )

        End If

        If Not String.IsNullOrWhiteSpace(text) Then

            content.Children.Add(
                New TextBlock With {
                    .Text = text,
                    .Margin = New Thickness(
                        0,
                        If(String.IsNullOrWhiteSpace(title), 0, 6),
                        0,
                        0
                    ),
                    .TextWrapping = TextWrapping.Wrap,
                    .FontSize = 14,
                    .LineHeight = 22,
                    .Foreground = GetBrush(
                        "BrushTextSecondary",
                        Brushes.Gray
                    )
                }
            )

        End If

        Dim container As Border = New Border With {
            .Padding = New Thickness(14),
            .Margin = New Thickness(0, 4, 0, 18),
            .CornerRadius = New CornerRadius(8),
            .BorderThickness = New Thickness(1),
            .Background = GetBrush(
                "BrushHeimdallCardSurfaceAlt",
                Brushes.Transparent
            ),
            .BorderBrush = GetBrush(
                If(isWarning, "BrushOperationWarning", "BrushBorderSecondary"),
                If(isWarning, Brushes.DarkOrange, Brushes.Gray)
            ),
            .Child = content
        }

        document.Blocks.Add(
            New BlockUIContainer(container)
        )

    End Sub

    Private Sub AddDeepDive(
        document As FlowDocument,
        title As String,
        text As String
    )

        ' Unlike AddCallout, the title TextBlock is always created, and a blank title falls back
        ' to a fixed German label.
        Dim content As Panel = New StackPanel()

        content.Children.Add(
            New TextBlock With {
                .Text = If(
                    String.IsNullOrWhiteSpace(title),
                    "Tiefer erklärt",
                    title
                ),
                .FontSize = 14,
                .FontWeight = FontWeights.SemiBold,
                .Foreground = GetBrush(
                    "BrushTextPrimary",
                    Brushes.White
                )
            }
        )

        If Not String.IsNullOrWhiteSpace(text) Then

            content.Children.Add(
                New TextBlock With {
                    .Text = text,
                    .Margin = New Thickness(0, 6, 0, 0),
                    .TextWrapping = TextWrapping.Wrap,
                    .FontSize = 14,
                    .LineHeight = 22,
                    .Foreground = GetBrush(
                        "BrushTextSecondary",
                        Brushes.Gray
                    )
                }
            )

        End If

        Dim container As Border = New Border With {
            .Padding = New Thickness(14),
            .Margin = New Thickness(0, 4, 0, 18),
            .CornerRadius = New CornerRadius(8),
            .BorderThickness = New Thickness(1, 1, 1, 1),
            .Background = GetBrush(
                "BrushHeimdallCardSurfaceAlt",
                Brushes.Transparent
            ),
            .BorderBrush = GetBrush(
                "BrushTextMuted",
                Brushes.Gray
            ),
            .Child = content
        }

        document.Blocks.Add(
            New BlockUIContainer(container)
        )

    End Sub

    Private Sub AddImage(
        document As FlowDocument,
        source As String,
        caption As String
    )

        ' A blank source adds nothing at all, not even a placeholder.
        If String.IsNullOrWhiteSpace(source) Then
            Exit Sub
        End If

        Dim fullPath As String =
            _contentService.ResolveAssetPath(source)

        ' A missing file becomes a warning callout showing the unresolved source string, rather
        ' than an exception.
        If Not File.Exists(fullPath) Then
            AddCallout(
                document,
                "Bild nicht gefunden",
                source,
                True
            )
            Exit Sub
        End If

        Try

            Dim bitmap As BitmapImage = New BitmapImage()
            bitmap.BeginInit()
            ' OnLoad reads the whole file during EndInit so the file is not held open afterwards,
            ' and Freeze then makes the bitmap immutable.
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.UriSource = New Uri(
                fullPath,
                UriKind.Absolute
            )
            bitmap.EndInit()
            bitmap.Freeze()

            ' Uniform with DownOnly shrinks large images to fit within 720x480 while keeping their
            ' proportions, and never enlarges small ones. Example: 1440x600 is scaled by 0.5 to
            ' 720x300, and 300x200 stays 300x200.
            Dim image As Image = New Image With {
                .Source = bitmap,
                .MaxWidth = 720,
                .MaxHeight = 480,
                .Stretch = Media.Stretch.Uniform,
                .StretchDirection = StretchDirection.DownOnly,
                .HorizontalAlignment = HorizontalAlignment.Left
            }

            Dim imageStack As Panel = New StackPanel()
            imageStack.Children.Add(image)

            If Not String.IsNullOrWhiteSpace(caption) Then

                imageStack.Children.Add(
                    New TextBlock With {
                        .Text = caption,
                        .Margin = New Thickness(0, 8, 0, 0),
                        .FontSize = 12,
                        .TextWrapping = TextWrapping.Wrap,
                        .Foreground = GetBrush(
                            "BrushTextMuted",
                            Brushes.Gray
                        )
                    }
                )

            End If

            document.Blocks.Add(
                New BlockUIContainer(imageStack) With {
                    .Margin = New Thickness(0, 6, 0, 20)
                }
            )

        Catch ex As Exception

            ' Decode or URI errors are shown inline as a warning callout, so the rest of the
            ' article still renders.
            AddCallout(
                document,
                "Bild konnte nicht geladen werden",
                ex.Message,
                True
            )

        End Try

    End Sub

    Private Shared Sub AddMultilineText(
        paragraph As Paragraph,
        text As String
    )

        ' CRLF is normalised to LF before splitting. Example: "a\r\nb\nc" gives Run a, LineBreak,
        ' Run b, LineBreak, Run c; a trailing newline adds an empty final Run.
        Dim lines = text.Replace(vbCrLf, vbLf).Split(vbLf)

        For i = 0 To lines.Length - 1
            If i > 0 Then
                paragraph.Inlines.Add(New LineBreak())
            End If
            paragraph.Inlines.Add(New Run(lines(i)))
        Next

    End Sub

    Private Function GetBrush(
        resourceKey As String,
        fallback As Brush
    ) As Brush

        ' TryFindResource searches up the element tree and into application resources. A missing
        ' key or a resource that is not a Brush yields the fallback.
        Return If(
            TryCast(TryFindResource(resourceKey), Brush),
            fallback
        )

    End Function

    Private Sub ShowErrorDocument(
        titleText As String,
        detailText As String
    )

        ' The error is wrapped in an in-memory article so it is rendered by BuildDocument with the
        ' same header and warning-callout styling as real content.
        Dim errorArticle As HelpArticle = New HelpArticle With {
            .Category = "HILFE",
            .Title = titleText,
            .Intro = "Der Hilfeinhalt konnte nicht angezeigt werden."
        }

        errorArticle.Blocks.Add(
            New HelpBlock With {
                .Type = "warning",
                .Title = "Fehler",
                .Text = detailText
            }
        )

        ArticleViewer.Document = BuildDocument(errorArticle)

    End Sub

End Class
End Namespace
