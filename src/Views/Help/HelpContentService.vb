Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text.Json

Namespace Views.Help
    ''' <summary>
    ''' Lädt Hilfeinhalte aus JSON-Dateien und löst relative Pfade innerhalb des Hilfeordners auf.
    ''' Die Klasse trennt die Dateisuche, Deserialisierung und Pfadsicherung von der Navigationslogik der Views.
    ''' </summary>
    Public NotInheritable Class HelpContentService

        ''' <summary>
        ''' Absoluter Pfad des Inhaltsordners.
        ''' </summary>
        Private ReadOnly _contentRoot As String

        ''' <summary>
        ''' Optionen für die Deserialisierung der JSON-Dateien.
        ''' </summary>
        Private ReadOnly _jsonOptions As JsonSerializerOptions

        ''' <summary>
        ''' Cache der bereits geladenen Artikel.
        ''' </summary>
        Private ReadOnly _articleCache As Dictionary(Of String, HelpArticle)

        ''' <summary>
        ''' Initialisiert den Dienst standardmäßig auf den Ordner <c>Using</c> unterhalb des Hilfeverzeichnisses.
        ''' </summary>
        Public Sub New()
            ' The default name has no separator, so it resolves to Help_FAQ/Content/Using under
            ' the application base directory.
            Me.New("Using")
        End Sub

        ''' <summary>
        ''' Initialisiert den Dienst mit einem konfigurierbaren Hilfeordner relativ zum Hilfeverzeichnis.
        ''' </summary>
        ''' <param name="contentRoot">Relativer Name oder Pfad des Hilfeordners ausgehend vom Hilfeverzeichnis.</param>
        Public Sub New(contentRoot As String)

            If String.IsNullOrWhiteSpace(contentRoot) Then
                Throw New ArgumentException("Der Hilfeordner darf nicht leer sein.", NameOf(contentRoot))
            End If

            Dim configuredValue As String = contentRoot.Trim()
            Dim containsDirectorySeparator As Boolean =
                configuredValue.IndexOf(Path.DirectorySeparatorChar) >= 0 _
                OrElse configuredValue.IndexOf(Path.AltDirectorySeparatorChar) >= 0

            ' A rooted value or one containing a separator is taken as a path. A relative one such
            ' as "Docs/Help" resolves against the current working directory, not the application
            ' folder.
            If Path.IsPathRooted(configuredValue) OrElse containsDirectorySeparator Then
                _contentRoot = Path.GetFullPath(configuredValue)
            Else
                _contentRoot = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "Help_FAQ", "Content", configuredValue))
            End If

            _jsonOptions = New JsonSerializerOptions() With {
                .PropertyNameCaseInsensitive = True,
                .AllowTrailingCommas = True,
                .ReadCommentHandling = JsonCommentHandling.Skip
            }

            ' Keys are the trimmed caller strings before separator mapping. So "a/b.json" and
            ' "A/B.json" share an entry, but "a\b.json" gets its own.
            _articleCache = New Dictionary(Of String, HelpArticle)(StringComparer.OrdinalIgnoreCase)

        End Sub

        ''' <summary>
        ''' Gibt den absoluten Basispfad der Hilfeinhalte zurück.
        ''' </summary>
        ''' <returns>Absoluter Pfad des Hilfeordners.</returns>
        Public ReadOnly Property ContentRoot As String
            Get
                Return _contentRoot
            End Get
        End Property

        ''' <summary>
        ''' Lädt die Hilfenavigation aus der JSON-Datei.
        ''' </summary>
        ''' <returns>Deserialisiertes Navigationsdokument.</returns>
        Public Function LoadNavigation() As HelpNavigationDocument

            Dim navigationPath As String = ResolvePath("navigation.json")
            If Not File.Exists(navigationPath) Then
                Throw New FileNotFoundException("Die Hilfenavigation wurde nicht gefunden.", navigationPath)
            End If

            ' Malformed JSON throws JsonException; only a literal null document yields Nothing. An
            ' explicit "nodes": null replaces the list initializer, hence the check below.
            Dim navigation As HelpNavigationDocument = JsonSerializer.Deserialize(Of HelpNavigationDocument)(File.ReadAllText(navigationPath), _jsonOptions)
            If navigation Is Nothing Then
                Throw New InvalidDataException("Die Hilfenavigation konnte nicht gelesen werden.")
            End If

            If navigation.Nodes Is Nothing Then
                navigation.Nodes = New List(Of HelpNavigationNode)()
            End If

            Return navigation

        End Function

        ''' <summary>
        ''' Lädt einen Hilfeartikel anhand eines relativen Pfads innerhalb des Hilfeordners.
        ''' </summary>
        ''' <param name="relativePath">Relativer Pfad zum Artikel.</param>
        ''' <returns>Deserialisierter Hilfeartikel.</returns>
        Public Function LoadArticle(relativePath As String) As HelpArticle

            If String.IsNullOrWhiteSpace(relativePath) Then
                Throw New ArgumentException("Es wurde kein Hilfeartikel angegeben.", NameOf(relativePath))
            End If

            Dim normalizedPath As String = relativePath.Trim()

            Dim cachedArticle As HelpArticle = Nothing
            ' A cached article is returned without touching the file, so edits on disk appear only
            ' after ClearArticleCache.
            If _articleCache.TryGetValue(normalizedPath, cachedArticle) Then
                Return cachedArticle
            End If

            Dim articlePath As String = ResolvePath(normalizedPath)
            If Not File.Exists(articlePath) Then
                Throw New FileNotFoundException("Der Hilfeartikel wurde nicht gefunden.", articlePath)
            End If

            Dim article As HelpArticle = JsonSerializer.Deserialize(Of HelpArticle)(File.ReadAllText(articlePath), _jsonOptions)
            If article Is Nothing Then
                Throw New InvalidDataException("Der Hilfeartikel konnte nicht gelesen werden.")
            End If

            If article.Blocks Is Nothing Then
                article.Blocks = New List(Of HelpBlock)()
            End If

            ' Only successfully parsed articles are cached. A missing or unreadable file is tried
            ' again on every call.
            _articleCache(normalizedPath) = article
            Return article

        End Function

        ''' <summary>
        ''' Löst einen relativen Assetpfad innerhalb des Hilfeordners auf.
        ''' </summary>
        ''' <param name="relativePath">Relativer Pfad des Assets.</param>
        ''' <returns>Absoluter Dateipfad des Assets.</returns>
        Public Function ResolveAssetPath(relativePath As String) As String
            ' Assets get the same containment check, but the returned path is not checked for
            ' existence.
            Return ResolvePath(relativePath)
        End Function

        ''' <summary>
        ''' Leert den Artikelcache.
        ''' </summary>
        Public Sub ClearArticleCache()
            _articleCache.Clear()
        End Sub

        ''' <summary>
        ''' Normalisiert einen relativen Pfad und stellt sicher, dass die Auflösung im Hilfeordner bleibt.
        ''' </summary>
        ''' <param name="relativePath">Relativer Pfad.</param>
        ''' <returns>Absoluter, validierter Pfad.</returns>
        Private Function ResolvePath(relativePath As String) As String

            If String.IsNullOrWhiteSpace(relativePath) Then
                Throw New ArgumentException("Der relative Hilfepfad darf nicht leer sein.", NameOf(relativePath))
            End If

            Dim normalizedRelativePath As String = relativePath.Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar)
            ' GetFullPath collapses ".." before the containment test, so "../x.json" fails below.
            ' A rooted relativePath makes Combine drop _contentRoot, and the test then judges that
            ' path alone.
            Dim combinedPath As String = Path.GetFullPath(Path.Combine(_contentRoot, normalizedRelativePath))
            ' The trailing separator keeps a sibling such as "Using2" from passing as inside
            ' "Using".
            Dim normalizedRoot As String = _contentRoot.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

            ' The equality clause admits the root folder itself, for example ".".
            If Not combinedPath.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) _
               AndAlso Not String.Equals(combinedPath, _contentRoot, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Der angegebene Hilfepfad liegt außerhalb des Hilfeordners.")
            End If

            Return combinedPath

        End Function

    End Class

End Namespace
