' Reads the metadata of a single file without changing it and collects each finding into a
' MetadataInspectionReport as a categorized item with a risk level, an explanation and a source,
' plus free-text warnings. Inspect is the only public entry point. It records file-system size and
' timestamps, then the NTFS Zone.Identifier stream, and then dispatches by lowercase extension to
' the WPF image reader or the Office ZIP package reader. PDF and every other type get only a
' coverage note and a warning. The inspectors share no state beyond the report handed to each, so
' items appear in call order, and Office parts are read under size limits and entry caps.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Media.Imaging
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Liest ohne externe Bibliothek verfügbare eingebettete Metadaten
''' rein lesend aus.
''' </summary>
Public NotInheritable Class MetadataInspectionService

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared and
    ''' is reached through Inspect.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a fresh report on each call and always returns it for an existing file. Errors from
    ''' the image and Office readers are turned into warnings rather than thrown, so the caller gets
    ''' at least the file-system items.
    ''' </summary>
    Public Shared Function Inspect(filePath As String) As MetadataInspectionReport
        ' Null, empty, whitespace-only and non-existent paths are all rejected the same way,
        ' before any report is created.
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException(
                "Die ausgewählte Datei ist nicht vorhanden.",
                filePath)
        End If

        Dim result As New MetadataInspectionReport With {
            .FilePath = filePath
        }

        Dim info = New FileInfo(filePath)
        ' FormatBytes turns the raw length into a readable size, for example 1536 becomes "1.50
        ' KB" in an English culture.
        result.AddItem(
            "Dateisystem",
            "Dateigröße",
            FormatBytes(info.Length),
            MetadataRiskLevel.Technical,
            "Diese Information gehört zu den Eigenschaften der Datei auf diesem Computer.",
            "Windows-Dateisystem")

        ' The "g" format is the culture's short date plus short time, so the shown value depends
        ' on the user's regional settings and carries no seconds.
        result.AddItem(
            "Dateisystem",
            "Erstellt",
            info.CreationTime.ToString("g", CultureInfo.CurrentCulture),
            MetadataRiskLevel.Notice,
            "Dateisystem-Zeitstempel können Rückschlüsse auf das Entstehen oder Kopieren einer Datei zulassen. Sie sind nicht automatisch das tatsächliche Aufnahmedatum.",
            "Windows-Dateisystem")
        result.AddItem(
            "Dateisystem",
            "Zuletzt geändert",
            info.LastWriteTime.ToString("g", CultureInfo.CurrentCulture),
            MetadataRiskLevel.Notice,
            "Der Änderungszeitpunkt kann Arbeitsabläufe oder Aktivitäten verraten.",
            "Windows-Dateisystem")

        ' Runs before the extension dispatch, so origin items are reported for every file type,
        ' including PDF and unknown ones.
        InspectZoneIdentifier(filePath, result)

        ' The extension is lowered once so that ".JPG" and ".jpg" reach the same branch; a file
        ' without an extension yields an empty string and falls to Case Else.
        Dim extension = Path.GetExtension(filePath).ToLowerInvariant()
        Select Case extension
            Case ".jpg", ".jpeg", ".tif", ".tiff", ".png", ".bmp", ".gif"
                result.CoverageDescription = "Teilweise: Bild-/EXIF-Eigenschaften; IPTC, XMP und Herstellerdaten nicht vollständig erfasst."
                ' The catch-all here turns any failure of the image decoder, including unsupported
                ' or corrupt formats, into a warning while keeping the items already added.
                Try
                    InspectImage(filePath, result)
                Catch ex As Exception
                    result.Warnings.Add("Bildmetadaten konnten nicht vollständig gelesen werden: " & ex.Message)
                End Try
            Case ".docx", ".xlsx", ".pptx", ".docm", ".xlsm", ".pptm"
                result.CoverageDescription = "Teilweise: Office-Eigenschaften, Kommentare, externe Verknüpfungen und Word-Änderungsmarkierungen; weitere verborgene Inhalte nicht vollständig geprüft."
                ' Any exception that escapes InspectOffice ends up here, including a non-ZIP file
                ' whose ZipArchive constructor fails, and the Word revision scan, which has no
                ' per-part catch of its own.
                Try
                    InspectOffice(filePath, result)
                Catch ex As Exception
                    result.Warnings.Add("Office-Metadaten konnten nicht vollständig gelesen werden: " & ex.Message)
                End Try
            ' For PDF only the coverage text and a warning are added, so the report holds just the
            ' file-system and Zone.Identifier items.
            Case ".pdf"
                result.CoverageDescription = "Nicht vollständig: PDF-Metadaten (Info/XMP), Anhänge und verborgene Objekte werden in dieser Version noch nicht ausgewertet."
                result.Warnings.Add(
                    "PDF-Inhaltsmetadaten werden noch nicht ausgewertet. Die angezeigten " &
                    "Angaben stammen aus dem Dateisystem.")
            Case Else
                result.CoverageDescription = "Nicht vollständig: Für diesen Dateityp gibt es noch keinen speziellen Metadatenleser."
                result.Warnings.Add(
                    "Für diesen Dateityp wurden noch keine eingebetteten Metadaten untersucht.")
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Only the first frame's metadata is read. The decoder uses BitmapCacheOption.None, so every
    ''' property and query read stays inside the Using block while the file stream is still open.
    ''' </summary>
    Private Shared Sub InspectImage(
        filePath As String,
        result As MetadataInspectionReport)
        ' ReadWrite and Delete sharing let the file stay open in other programs while it is read;
        ' the stream itself is read-only.
        Using source As New FileStream(
            filePath,
            FileMode.Open,
            FileAccess.Read,
            FileShare.ReadWrite Or FileShare.Delete)
            Dim decoder = BitmapDecoder.Create(
                source,
                BitmapCreateOptions.DelayCreation,
                BitmapCacheOption.None)
            ' A decoder that yields no frames is left without a warning, unlike the
            ' missing-metadata case below.
            If decoder.Frames.Count = 0 Then Return

            ' TryCast gives Nothing when the frame offers no metadata or metadata of another type,
            ' and both cases produce the same warning.
            Dim metadata = TryCast(decoder.Frames(0).Metadata, BitmapMetadata)
            If metadata Is Nothing Then
                result.Warnings.Add(
                    "Der Bilddecoder hat keine lesbaren Metadaten geliefert.")
                Return
            End If

            ' Each getter is wrapped in a lambda so AddImageProperty can evaluate it inside its
            ' own Try, and a property the format cannot supply is skipped without stopping the
            ' remaining ones.
            AddImageProperty(result, "Bild", "Kamerahersteller", Function() metadata.CameraManufacturer, MetadataRiskLevel.Notice, "Der Hersteller kann das verwendete Aufnahmegerät erkennen lassen.")
            AddImageProperty(result, "Bild", "Kameramodell", Function() metadata.CameraModel, MetadataRiskLevel.Notice, "Das Kameramodell kann Hinweise auf das verwendete Gerät liefern.")
            AddImageProperty(result, "Bild", "Aufnahmedatum", Function() metadata.DateTaken, MetadataRiskLevel.PrivateData, "Das Aufnahmedatum kann Aufenthalte und Gewohnheiten nachvollziehbar machen.")
            AddImageProperty(result, "Bild", "Bearbeitungsprogramm", Function() metadata.ApplicationName, MetadataRiskLevel.Notice, "Ein Programmname verrät, womit die Datei bearbeitet wurde.")
            ' Author and Keywords are string collections; they are joined with ", ", and a missing
            ' collection becomes an empty string instead of throwing.
            AddImageProperty(result, "Persönlich", "Autor", Function() If(metadata.Author Is Nothing, "", String.Join(", ", metadata.Author)), MetadataRiskLevel.PrivateData, "Autorennamen können Rückschlüsse auf die Identität zulassen.")
            AddImageProperty(result, "Persönlich", "Kommentar", Function() metadata.Comment, MetadataRiskLevel.PrivateData, "Freitext-Kommentare können Namen, Orte oder vertrauliche Angaben enthalten.")
            AddImageProperty(result, "Persönlich", "Titel", Function() metadata.Title, MetadataRiskLevel.Notice, "Auch Bildtitel können persönliche Informationen enthalten.")
            AddImageProperty(result, "Persönlich", "Betreff", Function() metadata.Subject, MetadataRiskLevel.Notice, "Beschreibungen können private Details enthalten.")
            AddImageProperty(result, "Persönlich", "Stichwörter", Function() If(metadata.Keywords Is Nothing, "", String.Join(", ", metadata.Keywords)), MetadataRiskLevel.PrivateData, "Stichwörter können Personen, Orte oder interne Projektinformationen enthalten.")
            AddImageProperty(result, "Persönlich", "Copyright", Function() metadata.Copyright, MetadataRiskLevel.PrivateData, "Copyright-Angaben enthalten häufig Namen oder Organisationen.")

            ' The two prefixes address the EXIF directory inside a JPEG APP1 segment and the root
            ' IFD of a TIFF. A prefix that does not fit the container makes ContainsQuery return
            ' False or throw, and AddImageQuery drops the item either way.
            For Each prefix In {"/app1/ifd/", "/ifd/"}
                AddImageQuery(metadata, prefix & "{ushort=315}", "Persönlich", "Bildautor (EXIF)", MetadataRiskLevel.PrivateData, "Ein EXIF-Autor kann den Urheber verraten.", result)
                AddImageQuery(metadata, prefix & "{ushort=316}", "Persönlich", "Computer (EXIF)", MetadataRiskLevel.PrivateData, "Der Computername kann Rückschlüsse auf den Bearbeitungsplatz zulassen.", result)
                AddImageQuery(metadata, prefix & "{ushort=305}", "Bild", "Software (EXIF)", MetadataRiskLevel.Notice, "Das verwendete Programm kann im Bild gespeichert sein.", result)
                AddImageQuery(metadata, prefix & "exif/{ushort=42032}", "Persönlich", "Kameraeigentümer", MetadataRiskLevel.PrivateData, "Ein Eigentümername kann die Identität offenlegen.", result)
                AddImageQuery(metadata, prefix & "exif/{ushort=42033}", "Gerät", "Kamera-Seriennummer", MetadataRiskLevel.Sensitive, "Eindeutige Gerätenummern können verschiedene Bilder miteinander verknüpfen.", result)
                AddImageQuery(metadata, prefix & "exif/{ushort=42037}", "Gerät", "Objektiv-Seriennummer", MetadataRiskLevel.Sensitive, "Eindeutige Gerätenummern können die Wiedererkennung ermöglichen.", result)
                AddImageQuery(metadata, prefix & "exif/{ushort=37510}", "Persönlich", "Benutzerkommentar (EXIF)", MetadataRiskLevel.PrivateData, "Benutzerkommentare können vertrauliche Informationen enthalten.", result)
                ' GPS tags are shown as raw values; rational triples come back as arrays and are
                ' joined by FormatMetadataValue, with no conversion to degrees.
                AddImageQuery(metadata, prefix & "gps/{ushort=1}", "GPS", "Breitengrad (Richtung)", MetadataRiskLevel.Sensitive, "GPS-Angaben können den Aufnahmeort preisgeben.", result)
                AddImageQuery(metadata, prefix & "gps/{ushort=2}", "GPS", "Breitengrad (Rohwert)", MetadataRiskLevel.Sensitive, "GPS-Angaben können den Aufnahmeort preisgeben.", result)
                AddImageQuery(metadata, prefix & "gps/{ushort=3}", "GPS", "Längengrad (Richtung)", MetadataRiskLevel.Sensitive, "GPS-Angaben können den Aufnahmeort preisgeben.", result)
                AddImageQuery(metadata, prefix & "gps/{ushort=4}", "GPS", "Längengrad (Rohwert)", MetadataRiskLevel.Sensitive, "GPS-Angaben können den Aufnahmeort preisgeben.", result)
                AddImageQuery(metadata, prefix & "gps/{ushort=6}", "GPS", "Höhe (Rohwert)", MetadataRiskLevel.Sensitive, "Die Höhe ergänzt die Standortinformation.", result)
                AddImageQuery(metadata, prefix & "gps/{ushort=29}", "GPS", "GPS-Datum", MetadataRiskLevel.PrivateData, "Der GPS-Zeitstempel kann Bewegungen zeitlich einordnen.", result)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Adds one item for a metadata query path only if the path exists and yields a non-null value.
    ''' The query string goes into the source text, so the report shows which tag path the value
    ''' came from.
    ''' </summary>
    Private Shared Sub AddImageQuery(
        metadata As BitmapMetadata,
        query As String,
        category As String,
        name As String,
        risk As MetadataRiskLevel,
        explanation As String,
        result As MetadataInspectionReport)
        ' The bare Catch swallows every failure of ContainsQuery, GetQuery or formatting, so one
        ' malformed tag never stops the remaining queries.
        Try
            If Not metadata.ContainsQuery(query) Then Return
            Dim value = metadata.GetQuery(query)
            If value Is Nothing Then Return

            result.AddItem(
                category,
                name,
                FormatMetadataValue(value),
                risk,
                explanation,
                "Bild-Tag " & query)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns a raw metadata value into display text. Byte arrays are tested before the general
    ''' Array case because a Byte() is also an Array and would otherwise be listed number by number.
    ''' </summary>
    Private Shared Function FormatMetadataValue(value As Object) As String
        If TypeOf value Is Byte() Then
            Dim bytes = DirectCast(value, Byte())
            If bytes.Length = 0 Then Return ""

            ' Trailing and leading NULs and spaces are stripped first, so bytes 41 42 00 become
            ' "AB". Text is accepted only if no control character other than line feed remains;
            ' anything else falls through to the hex dump.
            Dim text = Encoding.UTF8.GetString(bytes).Trim(ChrW(0), " "c)
            If text.Length > 0 AndAlso text.All(Function(c) Not Char.IsControl(c) OrElse c = ChrW(10)) Then
                Return text
            End If
            ' The hex dump is cut to the first 48 bytes, so a 200-byte blob shows 48 pairs
            ' separated by dashes.
            Return "Binärdaten: " & BitConverter.ToString(bytes, 0, Math.Min(bytes.Length, 48))
        ElseIf TypeOf value Is Array Then
            Dim values As New List(Of String)
            ' Array elements use the invariant culture, so an array of 1, 2 and 3 becomes "1 / 2 /
            ' 3" regardless of the user's decimal separator.
            For Each item In CType(value, Array)
                values.Add(Convert.ToString(item, CultureInfo.InvariantCulture))
            Next
            Return String.Join(" / ", values)
        Else
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End If
    End Function

    ''' <summary>
    ''' readValue is invoked inside the Try, so getter exceptions are caught here. A Nothing or
    ''' empty result is passed on to AddItem without a check in this method.
    ''' </summary>
    Private Shared Sub AddImageProperty(
        result As MetadataInspectionReport,
        category As String,
        name As String,
        readValue As Func(Of String),
        risk As MetadataRiskLevel,
        explanation As String)
        Try
            result.AddItem(
                category,
                name,
                readValue.Invoke(),
                risk,
                explanation,
                "Bild-Eigenschaften")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Treats the file as an Office Open XML ZIP package and runs the sub-readers in a fixed order:
    ''' document properties, comment parts, relationship parts, the thumbnail check and, for Word
    ''' files only, revision marks.
    ''' </summary>
    Private Shared Sub InspectOffice(
        filePath As String,
        result As MetadataInspectionReport)
        Using source As New FileStream(
            filePath,
            FileMode.Open,
            FileAccess.Read,
            FileShare.ReadWrite Or FileShare.Delete)
            Using archive As New ZipArchive(
                source,
                ZipArchiveMode.Read,
                leaveOpen:=False)
                ' Each property part has its own Try, so a broken core.xml does not hide app.xml
                ' or custom.xml. The filter catches only XML, data and I/O errors; any other
                ' exception leaves InspectOffice and ends the whole Office inspection in Inspect.
                For Each partName In {"docProps/core.xml", "docProps/app.xml", "docProps/custom.xml"}
                    Try
                        ReadOfficeProperties(archive, partName, result)
                    Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException
                        result.Warnings.Add("Dokumenteigenschaften " & partName & " konnten nicht vollständig gelesen werden: " & ex.Message)
                    End Try
                Next

                ' Take(101) fetches one entry past the limit of 100, which is enough to detect an
                ' overflow without enumerating every entry. The count shown in the item is
                ' therefore capped at 101.
                Dim commentParts = archive.Entries.Where(Function(entry) IsOfficeCommentPart(entry.FullName)).Take(101).ToList()
                If commentParts.Count > 0 Then
                    result.AddItem("Dokument", "Kommentarbereiche", commentParts.Count.ToString(CultureInfo.InvariantCulture), MetadataRiskLevel.PrivateData, "Kommentare, Bearbeiter und deren Texte können beim Teilen der Datei sichtbar bleiben.", "Office-Paketstruktur")
                    If commentParts.Count > 100 Then
                        result.Warnings.Add("Mehr als 100 Kommentar-/Personenbereiche vorhanden; weitere Bereiche wurden nicht untersucht.")
                    End If

                    For Each commentPart In commentParts.Take(100)
                        Try
                            InspectOfficeCommentPart(commentPart, result)
                        Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException
                            result.Warnings.Add("Kommentarbereich " & commentPart.FullName & " konnte nicht vollständig gelesen werden: " & ex.Message)
                        End Try
                    Next
                End If

                ' Every entry ending in .rels counts, whatever its folder, with backslashes
                ' normalized so that differently written archive paths match too.
                Dim relationshipParts = archive.Entries.Where(Function(entry) entry.FullName.Replace("\", "/").ToLowerInvariant().EndsWith(".rels", StringComparison.Ordinal)).Take(101).ToList()
                If relationshipParts.Count > 100 Then
                    result.Warnings.Add("Mehr als 100 Beziehungsdateien vorhanden; externe Verknüpfungen möglicherweise unvollständig erfasst.")
                End If

                For Each relationshipPart In relationshipParts.Take(100)
                    Try
                        InspectOfficeRelationships(relationshipPart, result)
                    Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException
                        result.Warnings.Add("Verknüpfungsbereich " & relationshipPart.FullName & " konnte nicht vollständig gelesen werden: " & ex.Message)
                    End Try
                Next

                ' Only the entry name of the first matching thumbnail is reported; its content is
                ' never opened.
                Dim thumbnail = archive.Entries.FirstOrDefault(Function(entry) entry.FullName.StartsWith("docProps/thumbnail.", StringComparison.OrdinalIgnoreCase))
                If thumbnail IsNot Nothing Then
                    result.AddItem("Dokument", "Eingebautes Vorschaubild", thumbnail.FullName, MetadataRiskLevel.Notice, "Die Datei besitzt eine gespeicherte Vorschau. Diese kann ältere oder nicht mehr gewünschte Inhalte sichtbar machen. Das Bild selbst wurde nicht analysiert.", "Office-Paketstruktur")
                End If

                ' StartsWith(".doc") matches both .docx and .docm, the only Word extensions that
                ' reach this method.
                If Path.GetExtension(filePath).ToLowerInvariant().StartsWith(".doc", StringComparison.Ordinal) Then
                    InspectWordRevisions(archive, result)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Decides from the entry path alone whether a part holds comments or comment authors. Prefixes
    ''' such as "word/comments" also match "word/commentsExtended.xml", and only .xml entries
    ''' qualify.
    ''' </summary>
    Private Shared Function IsOfficeCommentPart(entryName As String) As Boolean
        Dim normalized = entryName.Replace("\", "/").ToLowerInvariant()
        If Not normalized.EndsWith(".xml", StringComparison.Ordinal) Then Return False

        Return normalized.StartsWith("word/comments", StringComparison.Ordinal) OrElse normalized.StartsWith("word/people", StringComparison.Ordinal) OrElse normalized.StartsWith("xl/comments", StringComparison.Ordinal) OrElse normalized.StartsWith("xl/threadedcomments/", StringComparison.Ordinal) OrElse normalized.StartsWith("xl/persons/", StringComparison.Ordinal) OrElse normalized.StartsWith("ppt/comments/", StringComparison.Ordinal) OrElse normalized.StartsWith("ppt/commentauthors", StringComparison.Ordinal) OrElse normalized.StartsWith("ppt/persons/", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Loads one package part as an XDocument, or returns Nothing after a warning when the
    ''' uncompressed length exceeds maxBytes, which is 2 MB by default. Parse errors are not caught
    ''' here and reach the caller's exception filter.
    ''' </summary>
    Private Shared Function ReadOfficeXmlPart(
        entry As ZipArchiveEntry,
        result As MetadataInspectionReport,
        Optional maxBytes As Long = 2L * 1024L * 1024L) As XDocument
        If entry.Length > maxBytes Then
            result.Warnings.Add(entry.FullName & " ist zu groß (Grenze " & (maxBytes \ 1024L).ToString() & " KB) und wurde übersprungen.")
            Return Nothing
        End If

        ' Prohibiting DTDs, clearing the resolver and capping the character count keep a part from
        ' expanding entities or loading external resources, and bound its parsed size.
        Dim settings = New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = maxBytes
        }
        Using stream = entry.Open(), reader = XmlReader.Create(stream, settings)
            Return XDocument.Load(reader)
        End Using
    End Function

    ''' <summary>
    ''' Returns the trimmed value of the first attribute, in the element's own order, whose local
    ''' name matches any of the given names case-insensitively, ignoring namespaces. For an element
    ''' carrying userId before author, userId wins even though author is listed first. It returns ""
    ''' when nothing matches.
    ''' </summary>
    Private Shared Function OfficeAttribute(element As XElement, ParamArray names() As String) As String
        For Each attribute In element.Attributes()
            For Each expectedName In names
                If String.Equals(attribute.Name.LocalName, expectedName, StringComparison.OrdinalIgnoreCase) Then
                    Return attribute.Value.Trim()
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Walks every element of a comment or person part and classifies it by lowercase local name.
    ''' Comment elements yield an author id and text, person elements yield a display identity, and
    ''' author entries under an authors list yield a name. Unrecognized elements are skipped without
    ''' counting.
    ''' </summary>
    Private Shared Sub InspectOfficeCommentPart(
        entry As ZipArchiveEntry,
        result As MetadataInspectionReport)
        Dim document = ReadOfficeXmlPart(entry, result)
        If document Is Nothing OrElse document.Root Is Nothing Then Return

        Dim fieldCount As Integer = 0
        For Each element In document.Descendants()
            Dim name = element.Name.LocalName.ToLowerInvariant()
            Dim author As String = ""
            Dim role As String = ""
            Dim commentText As String = ""

            If name = "comment" OrElse name = "threadedcomment" OrElse name = "cm" Then
                role = "Kommentar"
                author = OfficeAttribute(element, "author", "personId", "authorId", "userId")
                ' Only leaf "t" or "text" elements are collected, matched case-sensitively. Blank
                ' fragments are dropped and at most 60 are joined with spaces, so long threads are
                ' shortened.
                Dim fragments = element.Descendants().Where(Function(x) (x.Name.LocalName = "t" OrElse x.Name.LocalName = "text") AndAlso Not x.HasElements).Select(Function(x) x.Value.Trim()).Where(Function(x) x.Length > 0).Take(60).ToList()
                commentText = String.Join(" ", fragments)
            ElseIf name = "cmauthor" OrElse name = "person" Then
                role = "Kommentierende Person"
                author = OfficeAttribute(element, "name", "displayName", "author", "userId", "initials", "email")
            ElseIf name = "author" AndAlso element.Parent IsNot Nothing AndAlso String.Equals(element.Parent.Name.LocalName, "authors", StringComparison.OrdinalIgnoreCase) Then
                role = "Kommentarautor"
                author = element.Value.Trim()
            End If

            If role.Length = 0 Then Continue For

            ' The counter covers only recognized entries, so the 101st one triggers the warning
            ' and stops the walk; its own author and text are not added.
            fieldCount += 1
            If fieldCount > 100 Then
                result.Warnings.Add("In " & entry.FullName & " wurden nur die ersten 100 Kommentar-/Personeneinträge untersucht.")
                Exit For
            End If

            If author.Length > 0 Then
                result.AddItem("Persönlich", role & ": Name/Kennung", author, MetadataRiskLevel.PrivateData, "Verfasserkennungen oder Namen können Personen mit Kommentaren und Bearbeitungen verknüpfen.", entry.FullName)
            End If
            If commentText.Length > 0 Then
                result.AddItem("Kommentare", "Gespeicherter Kommentartext", commentText, MetadataRiskLevel.PrivateData, "Kommentare können auch dann noch interne Diskussionen enthalten, wenn sie im Dokument nicht direkt sichtbar sind.", entry.FullName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports external targets from a relationships part, read with a 1 MB limit. Internal
    ''' relationships and those with an empty Target are skipped and do not count toward the cap of
    ''' 100.
    ''' </summary>
    Private Shared Sub InspectOfficeRelationships(
        entry As ZipArchiveEntry,
        result As MetadataInspectionReport)
        Dim document = ReadOfficeXmlPart(entry, result, 1024L * 1024L)
        If document Is Nothing OrElse document.Root Is Nothing Then Return

        Dim externalCount = 0
        For Each relationship In document.Descendants().Where(Function(x) String.Equals(x.Name.LocalName, "Relationship", StringComparison.OrdinalIgnoreCase))
            If Not String.Equals(OfficeAttribute(relationship, "TargetMode"), "External", StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim target = OfficeAttribute(relationship, "Target")
            If target.Length = 0 Then Continue For

            externalCount += 1
            If externalCount > 100 Then
                result.Warnings.Add("In " & entry.FullName & " wurden nur die ersten 100 externen Verknüpfungen untersucht.")
                Exit For
            End If
            Dim relationshipType = OfficeAttribute(relationship, "Type")
            Dim category = "Externer Verweis"
            ' The tests run in order and the first match wins. A type ending in
            ' "/attachedTemplate" contains "template" and becomes an external template; a type
            ' matching none of them keeps the generic external-reference label.
            If relationshipType.EndsWith("/hyperlink", StringComparison.OrdinalIgnoreCase) Then
                category = "Externer Hyperlink"
            ElseIf relationshipType.IndexOf("template", StringComparison.OrdinalIgnoreCase) >= 0 Then
                category = "Externe Dokumentvorlage"
            ElseIf relationshipType.IndexOf("image", StringComparison.OrdinalIgnoreCase) >= 0 Then
                category = "Extern eingebundenes Bild"
            ElseIf relationshipType.IndexOf("externalLink", StringComparison.OrdinalIgnoreCase) >= 0 Then
                category = "Externe Tabellenverknüpfung"
            End If

            result.AddItem("Verknüpfungen", category, target, MetadataRiskLevel.PrivateData, "Verknüpfte URLs oder Datei-/Netzwerkpfade können interne Server, Benutzernamen und andere Ziele verraten. Heimdall ruft diese Ziele nicht auf.", entry.FullName)
        Next
    End Sub

    ''' <summary>
    ''' Counts tracked-change elements in word/document.xml with a forward-only XmlReader instead of
    ''' an XDocument, which bounds memory for bodies up to the 12 MB limit checked below.
    ''' </summary>
    Private Shared Sub InspectWordRevisions(
        archive As ZipArchive,
        result As MetadataInspectionReport)
        Dim documentEntry = archive.GetEntry("word/document.xml")
        If documentEntry Is Nothing Then Return
        If documentEntry.Length > 12L * 1024L * 1024L Then
            result.Warnings.Add("Word-Inhalt ist zu groß für die Prüfung auf Änderungsmarkierungen; dieser Bereich wurde übersprungen.")
            Return
        End If

        Dim revisionCount = 0
        Dim sampleAuthors As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim settings = New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = 12L * 1024L * 1024L
        }

        Try
            Using stream = documentEntry.Open(), reader = XmlReader.Create(stream, settings)
                While reader.Read()
                    ' The namespace test uses a substring match on "wordprocessingml", so the
                    ' element names are counted only in a matching namespace and not in others
                    ' that reuse the same names.
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.NamespaceURI.Contains("wordprocessingml", StringComparison.OrdinalIgnoreCase) Then
                        Select Case reader.LocalName
                            Case "ins", "del", "moveFrom", "moveTo"
                                revisionCount += 1
                                ' The sample stops growing once 30 distinct names are held,
                                ' compared case-insensitively. Later revisions are still counted,
                                ' but their authors are not read.
                                If sampleAuthors.Count < 30 Then
                                    ' The author attribute is looked up in the element's own
                                    ' namespace, so an unqualified author attribute is not found.
                                    Dim author = reader.GetAttribute("author", reader.NamespaceURI)
                                    If Not String.IsNullOrWhiteSpace(author) Then sampleAuthors.Add(author)
                                End If
                        End Select
                        ' The check runs after each element in the matching namespace, so counting
                        ' stops exactly at 10,000, and the reported number then means at least
                        ' that many.
                        If revisionCount >= 10000 Then
                            result.Warnings.Add("Word-Änderungsmarkierungen wurden nur bis zu 10.000 Elementen gezählt.")
                            Exit While
                        End If
                    End If
                End While
            End Using
        Catch ex As XmlException
            result.Warnings.Add("Word-Änderungsmarkierungen konnten nicht vollständig geprüft werden: " & ex.Message)
            Return
        End Try

        If revisionCount = 0 Then Return
        result.AddItem("Bearbeitung", "Änderungsmarkierungen", revisionCount.ToString(CultureInfo.InvariantCulture), MetadataRiskLevel.PrivateData, "Nicht angenommene Änderungen können ältere Formulierungen und Bearbeitungsdetails enthalten. Heimdall liest den eigentlichen Änderungstext hier nicht aus.", documentEntry.FullName)
        For Each author In sampleAuthors
            result.AddItem("Persönlich", "Bearbeiter einer Word-Änderung", author, MetadataRiskLevel.PrivateData, "Der in Änderungsmarkierungen gespeicherte Bearbeitername kann Rückschlüsse auf beteiligte Personen zulassen.", documentEntry.FullName)
        Next
    End Sub

    ''' <summary>
    ''' Reads one docProps part with the same XML limits as ReadOfficeXmlPart but its own oversize
    ''' message. custom.xml is handled separately; core.xml and app.xml are mapped element by
    ''' element to groups and risks.
    ''' </summary>
    Private Shared Sub ReadOfficeProperties(
        archive As ZipArchive,
        entryName As String,
        result As MetadataInspectionReport)
        Dim entry = archive.GetEntry(entryName)
        If entry Is Nothing Then Return

        If entry.Length > 2L * 1024L * 1024L Then
            result.Warnings.Add(entryName & " ist für die erste Analyse ungewöhnlich groß und wurde übersprungen.")
            Return
        End If

        Dim settings = New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = 2L * 1024L * 1024L
        }
        Using stream = entry.Open(), reader = XmlReader.Create(stream, settings)
            Dim document = XDocument.Load(reader)
            If document.Root Is Nothing Then Return

            If entryName.EndsWith("custom.xml", StringComparison.Ordinal) Then
                ' Each custom property takes its name from an unqualified "name" attribute and its
                ' value from all leaf descendants joined with "; ". At most 300 properties are
                ' read.
                For Each [property] In document.Root.Elements().Take(300)
                    Dim nameAttribute = [property].Attribute("name")
                    Dim propertyName = If(nameAttribute Is Nothing, "Benutzerdefinierte Eigenschaft", nameAttribute.Value)
                    Dim value = String.Join("; ", [property].Descendants().Where(Function(x) Not x.HasElements).Select(Function(x) x.Value))
                    result.AddItem("Benutzerdefiniert", propertyName, value, MetadataRiskLevel.PrivateData, "Eigene Dokumenteigenschaften können interne Namen, Kennungen oder Geschäftsangaben offenlegen.", entryName)
                Next
                Return
            End If

            For Each element In document.Root.Elements().Take(300)
                Dim name = element.Name.LocalName
                ' XElement.Value concatenates all nested text, so an app.xml element with child
                ' elements appears as a single run-together string.
                Dim content = element.Value
                If String.IsNullOrWhiteSpace(content) Then Continue For

                Dim category As String = name
                Dim group As String = "Dokument"
                Dim risk As MetadataRiskLevel = MetadataRiskLevel.Technical
                Dim explanation = "Technische oder beschreibende Dokumenteigenschaft."

                ' Matching is on the lowercased local name, so the namespace prefix is ignored:
                ' dc:creator becomes "Ersteller" in the personal group with PrivateData. Unlisted
                ' names keep their raw name with the Technical risk.
                Select Case name.ToLowerInvariant()
                    Case "creator", "lastmodifiedby", "manager"
                        category = If(name.Equals("lastModifiedBy", StringComparison.OrdinalIgnoreCase), "Zuletzt bearbeitet von", If(name.Equals("creator", StringComparison.OrdinalIgnoreCase), "Ersteller", "Manager"))
                        group = "Persönlich"
                        risk = MetadataRiskLevel.PrivateData
                        explanation = "Personennamen können Urheber und Bearbeiter des Dokuments offenlegen."
                    Case "company"
                        category = "Unternehmen"
                        group = "Persönlich"
                        risk = MetadataRiskLevel.PrivateData
                        explanation = "Die Firmenzugehörigkeit kann auch bei extern weitergegebenen Dateien sichtbar sein."
                    Case "keywords", "subject", "description", "title", "category", "contentstatus"
                        category = "Dokument: " & name
                        risk = MetadataRiskLevel.Notice
                        explanation = "Titel und freie Beschreibungstexte können vertrauliche oder personenbezogene Informationen enthalten."
                    Case "created", "modified", "lastprinted"
                        category = "Zeitpunkt: " & name
                        risk = MetadataRiskLevel.Notice
                        explanation = "Dokumentzeitstempel können Arbeitsabläufe und Erstellungszeiten verraten."
                    Case "template", "hyperlinkbase"
                        category = "Vorlage / Verweis: " & name
                        risk = MetadataRiskLevel.PrivateData
                        explanation = "Vorlagen- und Verweispfade können interne Strukturen, Rechnernamen oder URLs preisgeben."
                    Case "application", "appversion", "revision"
                        category = "Programm / Revision: " & name
                        risk = MetadataRiskLevel.Notice
                        explanation = "Versions- und Programminformationen können technische Hintergründe offenlegen."
                End Select

                result.AddItem(group, category, content, risk, explanation, entryName)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Opens the NTFS alternate data stream with the "path:Zone.Identifier" syntax and reports the
    ''' origin URLs and the zone value as key=value lines. Streams over 8 KB are skipped with a
    ''' warning.
    ''' </summary>
    Private Shared Sub InspectZoneIdentifier(
        filePath As String,
        result As MetadataInspectionReport)
        Try
            Using source As New FileStream(
                filePath & ":Zone.Identifier",
                FileMode.Open,
                FileAccess.Read,
                FileShare.ReadWrite Or FileShare.Delete)
                If source.Length > 8192L Then
                    result.Warnings.Add("Zone.Identifier ist ungewöhnlich groß und wurde nicht ausgewertet.")
                    Return
                End If

                ' The UTF-8 reader detects a byte order mark, so files with a UTF-16 mark are also
                ' decoded correctly.
                Using reader As New StreamReader(source, Encoding.UTF8, True)
                    ' Splitting on both CRLF and LF handles either line ending. Lines without "=",
                    ' such as a section header, are skipped, and the value keeps any further "="
                    ' characters.
                    For Each line In reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
                        Dim separator = line.IndexOf("="c)
                        If separator < 0 Then Continue For

                        Dim key = line.Substring(0, separator).Trim()
                        Dim value = line.Substring(separator + 1).Trim()

                        Select Case key.ToLowerInvariant()
                            Case "hosturl", "referrerurl"
                                ' The key is reported in its original spelling, so HostUrl and
                                ' hosturl produce differently named items.
                                result.AddItem(
                                    "Herkunft",
                                    key,
                                    value,
                                    MetadataRiskLevel.Sensitive,
                                    "Herkunfts- und Verweis-URLs können besuchte Webseiten, Pfade und teilweise Zugangsdaten enthalten.",
                                    "NTFS Zone.Identifier")
                            Case "zoneid"
                                result.AddItem(
                                    "Herkunft",
                                    "Sicherheitszone",
                                    value,
                                    MetadataRiskLevel.Notice,
                                    "Windows speichert damit teilweise, aus welcher Sicherheitszone eine Datei stammt.",
                                    "NTFS Zone.Identifier")
                        End Select
                    Next
                End Using
            End Using
        Catch ex As FileNotFoundException
            ' Kein Herkunftsdatenstrom vorhanden.
        Catch ex As DirectoryNotFoundException
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
            result.Warnings.Add(
                "Der Windows-Herkunftsdatenstrom konnte wegen fehlender " &
                "Berechtigungen nicht geprüft werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or TB is reached, then formats with two
    ''' decimals. Values under 1024 return early, so unitIndex is at least 0 after the loop: 1048576
    ''' gives "1.00 MB" in an English culture.
    ''' </summary>
    Private Shared Function FormatBytes(value As Long) As String
        If value < 1024L Then
            Return value.ToString(CultureInfo.CurrentCulture) & " Bytes"
        End If

        Dim units = {"KB", "MB", "GB", "TB"}
        Dim size = CDbl(value)
        Dim unitIndex = -1
        Do While size >= 1024.0 AndAlso unitIndex < units.Length - 1
            size /= 1024.0
            unitIndex += 1
        Loop
        Return size.ToString("N2", CultureInfo.CurrentCulture) & " " & units(unitIndex)
    End Function
End Class
