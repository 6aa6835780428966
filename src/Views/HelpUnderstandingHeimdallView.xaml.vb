' Shows the help articles for the "Understanding" area. On first load, the view takes a navigation
' tree from HelpContentService, binds it to HelpTree and opens an article; selecting a tree node
' then loads that node's article. BuildDocument turns each article into a FlowDocument. It
' dispatches every block by its type string to Add* helpers that append paragraphs, numbered
' lists, bordered callouts or images, colored through GetBrush with hard-coded fallbacks. The tree
' and the last chosen article live in Shared fields, so later instances of the view reuse them.
' Load failures are shown as a synthetic error article built through the same BuildDocument path,
' so exceptions do not escape.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports WPFLernenUI.Heimdall.Views.Help

Namespace Views
    Public Class HelpUnderstandingHeimdallView

        ''' <summary>
        ''' Service bound to the "Understanding" content set. The navigation tree, article files and
        ''' image asset paths all come through it, so every path handled here is relative to that
        ''' set.
        ''' </summary>
        Private ReadOnly _contentService As HelpContentService

        ''' <summary>
        ''' Per-instance reference to the Shared tree, assigned during the first Loaded run of this
        ''' instance.
        ''' </summary>
        Private _navigation As HelpNavigationDocument
        ''' <summary>
        ''' WPF can raise Loaded more than once for the same element, for example when it is removed
        ''' from and re-added to the visual tree. This flag keeps the tree binding and the article
        ''' display from being redone each time.
        ''' </summary>
        Private _isLoaded As Boolean

        ''' <summary>
        ''' Shared by all instances of the view. It holds the same node objects for the life of the
        ''' process, so IsExpanded changes made by the user carry over to the next instance.
        ''' </summary>
        Private Shared _sessionNavigation As HelpNavigationDocument
        ''' <summary>
        ''' Relative path of the last article picked in the tree, restored by the next instance. It
        ''' is only written by tree selection, so the start article shown on first load is not
        ''' recorded here.
        ''' </summary>
        Private Shared _sessionArticle As String

        Public Sub New()
            InitializeComponent()
            _contentService = New HelpContentService("Understanding")
        End Sub

        ''' <summary>
        ''' The Shared tree must exist before it is bound, and it must be bound before an article is
        ''' shown. The session article takes precedence over the navigation's StartArticle; with
        ''' neither, the viewer keeps whatever document it already had.
        ''' </summary>
        Private Sub HelpUnderstandingHeimdallView_Loaded(ByVal sender As Object,
                                                     ByVal e As System.Windows.RoutedEventArgs)

            If _isLoaded Then
                Return
            End If

            _isLoaded = True

            Try
                ' The tree is fetched and collapsed only the first time any instance loads. Later
                ' instances skip the collapse, so they show the expansion state the user left.
                If _sessionNavigation Is Nothing Then
                    _sessionNavigation = _contentService.LoadNavigation()
                    CollapseAllNodes(_sessionNavigation.Nodes)
                End If

                _navigation = _sessionNavigation
                HelpTree.ItemsSource = _navigation.Nodes

                If Not String.IsNullOrWhiteSpace(_sessionArticle) Then
                    ShowArticle(_sessionArticle)
                ElseIf Not String.IsNullOrWhiteSpace(_navigation.StartArticle) Then
                    ShowArticle(_navigation.StartArticle)
                End If

            Catch ex As Exception
                ' If LoadNavigation throws, _sessionNavigation stays Nothing, so the next new
                ' instance tries again. This instance will not retry, because _isLoaded is already
                ' True. Article load errors never reach this handler, because ShowArticle catches
                ' its own.
                ShowErrorDocument("Hilfe konnte nicht geladen werden", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Depth-first recursion that sets IsExpanded to False on every node, skipping null entries
        ''' and leaves. The recursion depth equals the depth of the tree.
        ''' </summary>
        Private Sub CollapseAllNodes(ByVal nodes As IEnumerable(Of HelpNavigationNode))
            If nodes Is Nothing Then
                Return
            End If

            For Each node In nodes
                If node Is Nothing Then
                    Continue For
                End If

                node.IsExpanded = False

                If node.Children IsNot Nothing AndAlso node.Children.Count > 0 Then
                    CollapseAllNodes(node.Children)
                End If
            Next
        End Sub

        ''' <summary>
        ''' NewValue is Nothing when the selection is cleared, and grouping nodes may carry no
        ''' article; both cases leave the current document untouched. The path is stored before
        ''' loading, so an article that fails to load is still the one reopened by the next
        ''' instance.
        ''' </summary>
        Private Sub HelpTree_SelectedItemChanged(ByVal sender As Object,
                                             ByVal e As RoutedPropertyChangedEventArgs(Of Object))

            Dim selectedNode = TryCast(e.NewValue, HelpNavigationNode)
            If selectedNode Is Nothing Then
                Return
            End If

            If String.IsNullOrWhiteSpace(selectedNode.Article) Then
                Return
            End If

            _sessionArticle = selectedNode.Article
            ShowArticle(selectedNode.Article)
        End Sub

        ''' <summary>
        ''' Loads the article and replaces the viewer's whole document. On any failure, an error
        ''' article takes its place instead of the previous article.
        ''' </summary>
        Private Sub ShowArticle(ByVal relativePath As String)
            Try
                Dim article = _contentService.LoadArticle(relativePath)
                ArticleViewer.Document = BuildDocument(article)
            Catch ex As Exception
                ShowErrorDocument("Hilfeartikel konnte nicht geladen werden", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Zero page padding and an infinite ColumnWidth give a single full-width column, so the
        ''' document reads like a page rather than the viewer's default multi-column layout.
        ''' </summary>
        Private Function BuildDocument(ByVal article As HelpArticle) As System.Windows.Documents.FlowDocument
            Dim document As New System.Windows.Documents.FlowDocument()
            document.PagePadding = New Thickness(0)
            document.ColumnWidth = Double.PositiveInfinity
            document.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
            document.FontSize = 14
            document.Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)

            AddArticleHeader(document, article)

            For Each block In article.Blocks
                If block Is Nothing Then
                    Continue For
                End If

                ' Block types are matched after trimming and lowercasing, so " Warning " selects
                ' the warning branch. A null type becomes an empty string and falls to Case Else.
                Select Case (If(block.Type, String.Empty)).Trim().ToLowerInvariant()
                    Case "heading"
                        AddHeading(document, block.Title)

                    Case "paragraph"
                        AddParagraph(document, block.Text)

                    Case "steps"
                        AddSteps(document, block.Title, block.Items)

                    Case "info"
                        AddCallout(document, block.Title, block.Text, isWarning:=False)

                    Case "warning"
                        AddCallout(document, block.Title, block.Text, isWarning:=True)

                    Case "deepdive"
                        AddDeepDive(document, block.Title, block.Text)

                    Case "image"
                        AddImage(document, block.Source, block.Caption)

                    ' Unknown or missing types are not dropped if they carry text; they render as
                    ' a plain paragraph. Blocks with neither a known type nor text produce
                    ' nothing.
                    Case Else
                        If Not String.IsNullOrWhiteSpace(block.Text) Then
                            AddParagraph(document, block.Text)
                        End If
                End Select
            Next

            Return document
        End Function

        ''' <summary>
        ''' Writes up to three header lines: the category uppercased in small muted type, the title
        ''' at 26pt, and the intro. Only category and intro are optional; the title paragraph is
        ''' added even when it is empty.
        ''' </summary>
        Private Sub AddArticleHeader(ByVal document As System.Windows.Documents.FlowDocument,
                                     ByVal article As HelpArticle)
            If Not String.IsNullOrWhiteSpace(article.Category) Then
                Dim categoryParagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(article.Category.ToUpperInvariant()))
                categoryParagraph.Margin = New Thickness(0, 0, 0, 8)
                categoryParagraph.FontSize = 11
                categoryParagraph.FontWeight = System.Windows.FontWeights.SemiBold
                categoryParagraph.Foreground = GetBrush("BrushTextMuted", System.Windows.Media.Brushes.Gray)
                document.Blocks.Add(categoryParagraph)
            End If

            Dim titleParagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(If(article.Title, String.Empty)))
            titleParagraph.Margin = New Thickness(0, 0, 0, 10)
            titleParagraph.FontSize = 26
            titleParagraph.FontWeight = System.Windows.FontWeights.SemiBold
            titleParagraph.Foreground = GetBrush("BrushTextPrimary", System.Windows.Media.Brushes.White)
            document.Blocks.Add(titleParagraph)

            If Not String.IsNullOrWhiteSpace(article.Intro) Then
                Dim introParagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(article.Intro))
                introParagraph.Margin = New Thickness(0, 0, 0, 24)
                introParagraph.LineHeight = 22
                introParagraph.Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)
                document.Blocks.Add(introParagraph)
            End If
        End Sub

        ''' <summary>
        ''' Blank headings add nothing, so a steps block or article without a title leaves no empty
        ''' gap.
        ''' </summary>
        Private Sub AddHeading(ByVal document As System.Windows.Documents.FlowDocument,
                               ByVal text As String)
            If String.IsNullOrWhiteSpace(text) Then
                Return
            End If

            Dim paragraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(text))
            paragraph.Margin = New Thickness(0, 12, 0, 8)
            paragraph.FontSize = 17
            paragraph.FontWeight = System.Windows.FontWeights.SemiBold
            paragraph.Foreground = GetBrush("BrushTextPrimary", System.Windows.Media.Brushes.White)
            document.Blocks.Add(paragraph)
        End Sub

        ''' <summary>
        ''' Body paragraph whose embedded line breaks are kept as WPF LineBreaks by AddMultilineText
        ''' instead of being collapsed into one line.
        ''' </summary>
        Private Sub AddParagraph(ByVal document As System.Windows.Documents.FlowDocument,
                                 ByVal text As String)
            If String.IsNullOrWhiteSpace(text) Then
                Return
            End If

            Dim paragraph As New System.Windows.Documents.Paragraph()
            paragraph.Margin = New Thickness(0, 0, 0, 14)
            paragraph.LineHeight = 22
            paragraph.Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)
            AddMultilineText(paragraph, text)
            document.Blocks.Add(paragraph)
        End Sub

        ''' <summary>
        ''' Decimal-numbered list preceded by an optional heading. Blank items are skipped, so
        ''' numbering counts only real entries: {"A", "", "B"} becomes 1. A, 2. B. If every item is
        ''' blank, an empty list block is still appended.
        ''' </summary>
        Private Sub AddSteps(ByVal document As System.Windows.Documents.FlowDocument,
                             ByVal title As String,
                             ByVal items As List(Of String))
            If Not String.IsNullOrWhiteSpace(title) Then
                AddHeading(document, title)
            End If

            If items Is Nothing OrElse items.Count = 0 Then
                Return
            End If

            Dim list As New System.Windows.Documents.List()
            list.MarkerStyle = System.Windows.TextMarkerStyle.Decimal
            list.Margin = New Thickness(22, 0, 0, 18)
            list.Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)

            For Each item In items
                If String.IsNullOrWhiteSpace(item) Then
                    Continue For
                End If

                Dim itemParagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(item))
                itemParagraph.Margin = New Thickness(4, 2, 0, 6)
                itemParagraph.LineHeight = 22

                list.ListItems.Add(New System.Windows.Documents.ListItem(itemParagraph))
            Next

            document.Blocks.Add(list)
        End Sub

        ''' <summary>
        ''' Callouts are built from WPF controls inside a BlockUIContainer, because FlowDocument
        ''' blocks cannot draw a rounded border. isWarning switches both the title color and the
        ''' border to the warning brush. If title and text are both blank, an empty bordered box is
        ''' still added.
        ''' </summary>
        Private Sub AddCallout(ByVal document As System.Windows.Documents.FlowDocument,
                               ByVal title As String,
                               ByVal text As String,
                               ByVal isWarning As Boolean)
            Dim content As New System.Windows.Controls.StackPanel()

            If Not String.IsNullOrWhiteSpace(title) Then
                content.Children.Add(New System.Windows.Controls.TextBlock() With {
                                         .Text = title,
                                         .FontSize = 14,
                                         .FontWeight = System.Windows.FontWeights.SemiBold,
                                         .Foreground = GetBrush(If(isWarning, "BrushOperationWarning", "BrushTextPrimary"),
                                                                If(isWarning, System.Windows.Media.Brushes.DarkOrange, System.Windows.Media.Brushes.White))
                                     })
            End If

            If Not String.IsNullOrWhiteSpace(text) Then
                content.Children.Add(New System.Windows.Controls.TextBlock() With {
                                         .Text = text,
                                         .Margin = New Thickness(0, If(String.IsNullOrWhiteSpace(title), 0, 6), 0, 0),
                                         .TextWrapping = TextWrapping.Wrap,
                                         .FontSize = 14,
                                         .LineHeight = 22,
                                         .Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)
                                     })
            End If

            Dim border As New System.Windows.Controls.Border With {
                    .Padding = New Thickness(14),
                    .Margin = New Thickness(0, 4, 0, 18),
                    .CornerRadius = New CornerRadius(8),
                    .BorderThickness = New Thickness(1),
                    .Background = GetBrush("BrushHeimdallCardSurfaceAlt", System.Windows.Media.Brushes.Transparent),
                    .BorderBrush = GetBrush(If(isWarning, "BrushOperationWarning", "BrushBorderSecondary"),
                                            If(isWarning, System.Windows.Media.Brushes.DarkOrange, System.Windows.Media.Brushes.Gray)),
                    .Child = content
                }

            document.Blocks.Add(New System.Windows.Documents.BlockUIContainer(border))
        End Sub

        ''' <summary>
        ''' Same card layout as AddCallout, but with a muted border. The header line is always
        ''' present and falls back to "Tiefer erklärt" when no title is given.
        ''' </summary>
        Private Sub AddDeepDive(ByVal document As System.Windows.Documents.FlowDocument,
                                ByVal title As String,
                                ByVal text As String)
            Dim content As New System.Windows.Controls.StackPanel()

            content.Children.Add(New System.Windows.Controls.TextBlock() With {
                                     .Text = If(String.IsNullOrWhiteSpace(title), "Tiefer erklärt", title),
                                     .FontSize = 14,
                                     .FontWeight = System.Windows.FontWeights.SemiBold,
                                     .Foreground = GetBrush("BrushTextPrimary", System.Windows.Media.Brushes.White)
                                 })

            If Not String.IsNullOrWhiteSpace(text) Then
                content.Children.Add(New System.Windows.Controls.TextBlock() With {
                                         .Text = text,
                                         .Margin = New Thickness(0, 6, 0, 0),
                                         .TextWrapping = TextWrapping.Wrap,
                                         .FontSize = 14,
                                         .LineHeight = 22,
                                         .Foreground = GetBrush("BrushTextSecondary", System.Windows.Media.Brushes.Gray)
                                     })
            End If

            Dim border As New System.Windows.Controls.Border With {
                    .Padding = New Thickness(14),
                    .Margin = New Thickness(0, 4, 0, 18),
                    .CornerRadius = New CornerRadius(8),
                    .BorderThickness = New Thickness(1, 1, 1, 1),
                    .Background = GetBrush("BrushHeimdallCardSurfaceAlt", System.Windows.Media.Brushes.Transparent),
                    .BorderBrush = GetBrush("BrushTextMuted", System.Windows.Media.Brushes.Gray),
                    .Child = content
                }

            document.Blocks.Add(New System.Windows.Documents.BlockUIContainer(border))
        End Sub

        ''' <summary>
        ''' A missing file does not abort the article; it becomes a warning callout that shows the
        ''' unresolved source string. Decode errors are handled the same way, with the exception
        ''' message as the text.
        ''' </summary>
        Private Sub AddImage(ByVal document As System.Windows.Documents.FlowDocument,
                             ByVal source As String,
                             ByVal caption As String)
            If String.IsNullOrWhiteSpace(source) Then
                Return
            End If

            Dim imagePath = _contentService.ResolveAssetPath(source)
            If Not IO.File.Exists(imagePath) Then
                AddCallout(document,
                           "Bild nicht gefunden",
                           source,
                           isWarning:=True)
                Return
            End If

            Try
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                ' OnLoad reads the whole image into memory during EndInit, so the file is not kept
                ' open after loading. Decode failures surface at EndInit, inside the Try.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.UriSource = New Uri(imagePath, UriKind.Absolute)
                bitmap.EndInit()
                ' Freezing makes the bitmap immutable, so WPF can share it without tracking
                ' changes.
                bitmap.Freeze()

                Dim image As New System.Windows.Controls.Image() With {
                        .Source = bitmap,
                        .MaxWidth = 720,
                        .MaxHeight = 480,
                        .Stretch = System.Windows.Media.Stretch.Uniform,
                        .StretchDirection = System.Windows.Controls.StretchDirection.DownOnly,
                        .HorizontalAlignment = HorizontalAlignment.Left
                    }

                Dim stack As New System.Windows.Controls.StackPanel()
                stack.Children.Add(image)

                If Not String.IsNullOrWhiteSpace(caption) Then
                    stack.Children.Add(New System.Windows.Controls.TextBlock() With {
                                           .Text = caption,
                                           .Margin = New Thickness(0, 8, 0, 0),
                                           .FontSize = 12,
                                           .TextWrapping = TextWrapping.Wrap,
                                           .Foreground = GetBrush("BrushTextMuted", System.Windows.Media.Brushes.Gray)
                                       })
                End If

                document.Blocks.Add(New System.Windows.Documents.BlockUIContainer(stack) With {
                                        .Margin = New Thickness(0, 6, 0, 20)
                                    })

            Catch ex As Exception
                AddCallout(document,
                           "Bild konnte nicht geladen werden",
                           ex.Message,
                           isWarning:=True)
            End Try
        End Sub

        ''' <summary>
        ''' CRLF is first folded to LF so Windows line endings do not produce stray line breaks;
        ''' then the text is split on LF. For example, "a" CRLF "b" LF "c" yields Run "a",
        ''' LineBreak, Run "b", LineBreak, Run "c". A trailing newline adds one empty Run after a
        ''' final LineBreak.
        ''' </summary>
        Private Shared Sub AddMultilineText(ByVal paragraph As System.Windows.Documents.Paragraph,
                                            ByVal text As String)
            Dim lines = text.Replace(vbCrLf, vbLf).Split(vbLf)

            For i = 0 To lines.Length - 1
                If i > 0 Then
                    paragraph.Inlines.Add(New System.Windows.Documents.LineBreak())
                End If

                paragraph.Inlines.Add(New System.Windows.Documents.Run(lines(i)))
            Next
        End Sub

        ''' <summary>
        ''' TryFindResource searches this element's resources, then its ancestors, then application
        ''' resources. A missing key, or a resource that is not a Brush, returns the fallback, so
        ''' rendering still works without the theme dictionaries.
        ''' </summary>
        Private Function GetBrush(ByVal resourceKey As String,
                                  ByVal fallback As System.Windows.Media.Brush) As System.Windows.Media.Brush
            Dim brush = TryCast(TryFindResource(resourceKey), System.Windows.Media.Brush)
            If brush IsNot Nothing Then
                Return brush
            End If

            Return fallback
        End Function

        ''' <summary>
        ''' Wraps the failure in a synthetic article so the error takes on the same header and
        ''' warning-callout styling as real content. The exception message becomes the callout text.
        ''' </summary>
        Private Sub ShowErrorDocument(ByVal titleText As String,
                                      ByVal detailText As String)
            Dim article As New HelpArticle() With {
                .Category = "HILFE",
                .Title = titleText,
                .Intro = "Der Hilfeinhalt konnte nicht angezeigt werden."
            }

            article.Blocks.Add(New HelpBlock() With {
                                   .Type = "warning",
                                   .Title = "Fehler",
                                   .Text = detailText
                               })

            ArticleViewer.Document = BuildDocument(article)
        End Sub

    End Class
End Namespace
