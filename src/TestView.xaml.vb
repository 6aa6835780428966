' Builds a privacy report for one user-chosen file and shows it as rows in a data grid. A click
' opens a file dialog and hands the path to AnalyzeFile, which clears the shared _items collection
' and then runs five readers in a fixed order: file-system data, header signature, SHA-256 hash,
' image metadata and Windows shell details. Every reader reports only through AddItem, which rates
' each row with AnalyzeRisk and explains it with BuildRiskDescription. UpdateSummary then counts
' rows per risk level and shows the highest level found. All work runs synchronously on the thread
' that handles the click.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports Microsoft.Win32

Public Class TestView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Backing list for the grid. Because it is an ObservableCollection, each Add or Clear shows up
    ''' in dgMetadata straight away, and UpdateSummary reads it back to count risk levels.
    ''' </summary>
    Private ReadOnly _items As New ObservableCollection(Of MetadataItem)()

    Public Sub New()
        InitializeComponent()
        ' The binding must come after InitializeComponent, because dgMetadata is only created
        ' there.
        dgMetadata.ItemsSource = _items
    End Sub

    Private Sub BtnChooseFile_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Filter = "Alle Dateien (*.*)|*.*",
            .Title = "Datei für Heimdall-Metadatenanalyse auswählen",
            .CheckFileExists = True,
            .Multiselect = False
        }

        ' A cancelled dialog returns False, so nothing is analyzed and the current rows stay as
        ' they were.
        If Not dialog.ShowDialog() Then Return

        AnalyzeFile(dialog.FileName)
    End Sub

    Private Sub AnalyzeFile(filePath As String)
        ' Clearing first keeps rows from an earlier file out of this run. The count and summary
        ' texts act as placeholders until the Finally block rewrites them.
        _items.Clear()
        txtFile.Text = filePath
        txtCount.Text = "0 Einträge"
        txtSummary.Text = "Analyse läuft ..."

        Try
            ' A path that vanished after it was chosen still yields one Fehler row. UpdateSummary
            ' then reports it, and the Finally block runs again on the way out.
            If Not IO.File.Exists(filePath) Then
                AddItem("Fehler", "Datei", "Datei wurde nicht gefunden.")
                UpdateSummary()
                Return
            End If

            ' ReadFileSystemMetadata is the only reader without its own Try, so an exception there
            ' jumps to the outer Catch and skips every later reader. The other four catch their
            ' own errors, so one failing reader still lets the rest run.
            ReadFileSystemMetadata(filePath)
            ReadSignatureMetadata(filePath)
            ReadHashMetadata(filePath)
            ReadImageMetadata(filePath)
            ReadShellMetadata(filePath)

        Catch ex As System.Exception
            ' Only exceptions that escape a reader reach this row. The type name is prefixed so
            ' the cause can be told apart in the grid.
            AddItem("Fehler", "Analyse", ex.GetType().Name & ": " & ex.Message)
        Finally
            ' Runs on every exit path, including the early Return and the Catch, so the count and
            ' the overall risk always match _items.
            UpdateSummary()
        End Try
    End Sub

    ''' <summary>
    ''' FileInfo reads the attributes when a property is first used. If the file disappears first,
    ''' the later property reads can throw, and that reaches AnalyzeFile's Catch.
    ''' </summary>
    Private Sub ReadFileSystemMetadata(filePath As String)
        Dim fi As New IO.FileInfo(filePath)

        AddItem("Datei", "Vollständiger Pfad", fi.FullName)
        AddItem("Datei", "Name", fi.Name)
        AddItem("Datei", "Name ohne Erweiterung", Path.GetFileNameWithoutExtension(fi.Name))
        ' An empty extension (for example a file named "README") is shown as "(keine)" instead of
        ' an empty cell.
        AddItem("Datei", "Erweiterung", If(String.IsNullOrWhiteSpace(fi.Extension), "(keine)", fi.Extension))
        AddItem("Datei", "Ordner", If(fi.DirectoryName, ""))
        ' Human-readable size through FormatBytes, with the exact count on the next row; for
        ' example 1536 bytes shows as 1.5 KB and "1,536", with separators following the current
        ' culture.
        AddItem("Datei", "Größe", FormatBytes(fi.Length))
        AddItem("Datei", "Größe in Bytes", fi.Length.ToString("N0"))

        ' These names contain "erstellt", "geändert" or "letzter zugriff", so AnalyzeRisk rates
        ' them Mittel. The fixed format keeps local and UTC rows comparable.
        AddItem("Datei", "Erstellt lokal", fi.CreationTime.ToString("yyyy-MM-dd HH:mm:ss"))
        AddItem("Datei", "Erstellt UTC", fi.CreationTimeUtc.ToString("yyyy-MM-dd HH:mm:ss"))
        AddItem("Datei", "Geändert lokal", fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss"))
        AddItem("Datei", "Geändert UTC", fi.LastWriteTimeUtc.ToString("yyyy-MM-dd HH:mm:ss"))
        AddItem("Datei", "Letzter Zugriff lokal", fi.LastAccessTime.ToString("yyyy-MM-dd HH:mm:ss"))
        AddItem("Datei", "Letzter Zugriff UTC", fi.LastAccessTimeUtc.ToString("yyyy-MM-dd HH:mm:ss"))

        ' FileAttributes flags print as a comma-separated list such as "ReadOnly, Archive".
        ' Because that text has two capitalised words, LooksLikePersonName accepts it and
        ' AnalyzeRisk rates the row Hoch.
        AddItem("Datei", "Attribute", fi.Attributes.ToString())
        AddItem("Datei", "Schreibgeschützt", fi.IsReadOnly.ToString())
        AddItem("Datei", "Existiert", fi.Exists.ToString())
    End Sub

    ''' <summary>
    ''' Reads at most the first 32 bytes and reports them as hex, as printable text and as a
    ''' detected file type.
    ''' </summary>
    Private Sub ReadSignatureMetadata(filePath As String)
        Try
            Dim buffer(31) As Byte

            ' FileShare.ReadWrite lets the file be opened even while another process has it open
            ' for writing.
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' A single Read may return fewer bytes than asked for, and does for files shorter
                ' than 32 bytes. The real count is kept so nothing past it is treated as data.
                Dim read As Integer = stream.Read(buffer, 0, buffer.Length)

                ' A zero-length file gets one row and no hex, text or type rows.
                If read <= 0 Then
                    AddItem("Signatur", "Dateiinhalt", "Leere Datei")
                    Return
                End If

                ' The header is trimmed to the bytes actually read. A 10-byte file gives a 10-byte
                ' header, so DetectFileSignature's length guards see the true size and the hex row
                ' shows no trailing zeros.
                Dim header(read - 1) As Byte
                Array.Copy(buffer, header, read)

                ' BitConverter gives "AA-BB-..."; swapping the dashes for spaces makes
                ' space-separated hex pairs.
                AddItem("Signatur", "Header HEX", BitConverter.ToString(header).Replace("-", " "))
                AddItem("Signatur", "Header ASCII", ToSafeAscii(header))
                AddItem("Signatur", "Erkannt", DetectFileSignature(header))
            End Using

        Catch ex As System.Exception
            AddItem("Signatur", "Fehler", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hashes the whole file content as a stream, so memory use stays flat, but a large file keeps
    ''' the UI busy until the hash is done.
    ''' </summary>
    Private Sub ReadHashMetadata(filePath As String)
        Try
            Using sha As SHA256 = SHA256.Create()
                Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim hashBytes As Byte() = sha.ComputeHash(stream)
                    ' 32 hash bytes become 64 lowercase hex characters with no separators. The
                    ' name contains "sha-256", so AnalyzeRisk rates it Niedrig.
                    AddItem("Hash", "SHA-256", BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant())
                End Using
            End Using
        Catch ex As System.Exception
            AddItem("Hash", "SHA-256 Fehler", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Image metadata is only tried for these extensions, compared in lowercase so ".JPG" also
    ''' counts. Other files skip the section without adding a row.
    ''' </summary>
    Private Sub ReadImageMetadata(filePath As String)
        Dim ext As String = Path.GetExtension(filePath).ToLowerInvariant()

        If ext <> ".jpg" AndAlso ext <> ".jpeg" AndAlso ext <> ".png" AndAlso ext <> ".tif" AndAlso
           ext <> ".tiff" AndAlso ext <> ".bmp" AndAlso ext <> ".gif" AndAlso ext <> ".webp" Then
            Return
        End If

        Try
            ' New Uri needs an absolute path, which the file dialog supplies. OnLoad reads the
            ' whole image when the decoder is created, and IgnoreColorProfile skips colour-profile
            ' handling. A file whose content does not match its extension throws here and ends up
            ' as one Analysefehler row.
            Dim decoder As BitmapDecoder = BitmapDecoder.Create(
                New Uri(filePath),
                BitmapCreateOptions.IgnoreColorProfile,
                BitmapCacheOption.OnLoad)

            AddItem("Bild", "Decoder", decoder.GetType().Name)
            AddItem("Bild", "Frames", decoder.Frames.Count.ToString())

            ' A decoder with no frames still leaves the Decoder and Frames rows, but nothing else.
            If decoder.Frames.Count = 0 Then Return

            ' Only the first frame is examined, so later frames in a multi-frame GIF or TIFF are
            ' not reported.
            Dim frame As BitmapFrame = decoder.Frames(0)

            AddItem("Bild", "Breite", frame.PixelWidth.ToString())
            AddItem("Bild", "Höhe", frame.PixelHeight.ToString())
            AddItem("Bild", "DPI X", frame.DpiX.ToString("0.##"))
            AddItem("Bild", "DPI Y", frame.DpiY.ToString("0.##"))

            ' Format and bits per pixel are shown only for a real pixel format;
            ' PixelFormats.Default stands for no specific format.
            If frame.Format <> PixelFormats.Default Then
                AddItem("Bild", "Pixelformat", frame.Format.ToString())
                AddItem("Bild", "Bits pro Pixel", frame.Format.BitsPerPixel.ToString())
            End If

            If frame.Thumbnail IsNot Nothing Then
                AddItem("Bild", "Thumbnail", frame.Thumbnail.PixelWidth & " x " & frame.Thumbnail.PixelHeight)
            End If

            ' Frame metadata is only used when it is a BitmapMetadata; anything else gives a
            ' single status row.
            Dim meta As BitmapMetadata = TryCast(frame.Metadata, BitmapMetadata)

            If meta Is Nothing Then
                AddItem("EXIF", "Status", "Keine BitmapMetadata gefunden.")
                Return
            End If

            ' Runs first. An exception from one of its property reads goes to this method's Catch
            ' and skips all the path queries below. Each path query after this call catches its
            ' own errors instead, so a path that does not fit the image's container format (an
            ' app1 path on a PNG, a tEXt path on a JPEG) just adds no row.
            AddKnownBitmapMetadata(meta)

            ' EXIF-Daten
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=36867}", "EXIF", "DateTimeOriginal")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=36868}", "EXIF", "DateTimeDigitized")
            AddMetadataQuery(meta, "/app1/ifd/{uint=306}", "EXIF", "DateTime")
            AddMetadataQuery(meta, "/app1/ifd/{uint=271}", "EXIF", "Make")
            AddMetadataQuery(meta, "/app1/ifd/{uint=272}", "EXIF", "Model")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=33434}", "EXIF", "ExposureTime")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=33437}", "EXIF", "FNumber")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=34855}", "EXIF", "ISO")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=37386}", "EXIF", "FocalLength")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=37385}", "EXIF", "Flash")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=41986}", "EXIF", "ExposureMode")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=41987}", "EXIF", "WhiteBalance")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=40962}", "EXIF", "PixelXDimension")
            AddMetadataQuery(meta, "/app1/ifd/exif:{uint=40963}", "EXIF", "PixelYDimension")

            ' GPS-Daten
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=1}", "GPS", "LatitudeRef")
            ' Category "GPS" alone makes AnalyzeRisk return Extrem kritisch for every row in this
            ' block, whatever its name.
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=2}", "GPS", "Latitude")
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=3}", "GPS", "LongitudeRef")
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=4}", "GPS", "Longitude")
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=5}", "GPS", "AltitudeRef")
            AddMetadataQuery(meta, "/app1/ifd/gps/{uint=6}", "GPS", "Altitude")

            ' PNG-Textchunks
            AddMetadataQuery(meta, "/tEXt/Description", "PNG", "Description")
            AddMetadataQuery(meta, "/tEXt/Author", "PNG", "Author")
            AddMetadataQuery(meta, "/tEXt/Software", "PNG", "Software")
            AddMetadataQuery(meta, "/tEXt/Creation Time", "PNG", "Creation Time")

        Catch ex As System.Exception
            AddItem("Bild", "Analysefehler", ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the BitmapMetadata convenience properties that hold a value. Empty or whitespace
    ''' strings, empty lists and a rating of zero are left out, so the grid shows only fields that
    ''' exist.
    ''' </summary>
    Private Sub AddKnownBitmapMetadata(meta As BitmapMetadata)
        If Not String.IsNullOrWhiteSpace(meta.ApplicationName) Then
            AddItem("Metadaten", "ApplicationName", meta.ApplicationName)
        End If

        ' Author and Keywords are string collections, joined with ", " into one cell.
        If meta.Author IsNot Nothing AndAlso meta.Author.Count > 0 Then
            AddItem("Metadaten", "Author", String.Join(", ", meta.Author))
        End If

        If Not String.IsNullOrWhiteSpace(meta.CameraManufacturer) Then
            AddItem("EXIF", "Hersteller", meta.CameraManufacturer)
        End If

        If Not String.IsNullOrWhiteSpace(meta.CameraModel) Then
            AddItem("EXIF", "Kamera", meta.CameraModel)
        End If

        If Not String.IsNullOrWhiteSpace(meta.Comment) Then
            AddItem("Metadaten", "Comment", meta.Comment)
        End If

        If Not String.IsNullOrWhiteSpace(meta.Copyright) Then
            AddItem("Metadaten", "Copyright", meta.Copyright)
        End If

        If Not String.IsNullOrWhiteSpace(meta.DateTaken) Then
            AddItem("EXIF", "Aufnahmedatum", meta.DateTaken)
        End If

        If Not String.IsNullOrWhiteSpace(meta.Format) Then
            AddItem("Metadaten", "Format", meta.Format)
        End If

        If meta.Keywords IsNot Nothing AndAlso meta.Keywords.Count > 0 Then
            AddItem("Metadaten", "Keywords", String.Join(", ", meta.Keywords))
        End If

        If Not String.IsNullOrWhiteSpace(meta.Location) Then
            AddItem("Metadaten", "Location", meta.Location)
        End If

        ' Zero is treated as no rating, so only ratings above zero get a row.
        If meta.Rating > 0 Then
            AddItem("Metadaten", "Rating", meta.Rating.ToString())
        End If

        If Not String.IsNullOrWhiteSpace(meta.Subject) Then
            AddItem("Metadaten", "Subject", meta.Subject)
        End If

        If Not String.IsNullOrWhiteSpace(meta.Title) Then
            AddItem("Metadaten", "Title", meta.Title)
        End If
    End Sub

    ''' <summary>
    ''' Adds a row only when the query path exists in the metadata. The empty Catch treats any error
    ''' from ContainsQuery or GetQuery as "field not present", so one bad path never stops the
    ''' others.
    ''' </summary>
    Private Sub AddMetadataQuery(meta As BitmapMetadata, query As String, category As String, name As String)
        Try
            If meta.ContainsQuery(query) Then
                Dim value As Object = meta.GetQuery(query)
                ' GetQuery can return a string, a number, an array or a nested metadata block;
                ' FormatMetadataValue turns each into display text.
                AddItem(category, name, FormatMetadataValue(value))
            End If
        Catch
            ' Manche Felder sind nicht vorhanden, das ist normal.
        End Try
    End Sub

    ''' <summary>
    ''' Reads the column values the Windows shell shows for the file, through late-bound COM calls
    ''' on Shell.Application. Column names come from the shell, which is why AnalyzeRisk also
    ''' matches German terms.
    ''' </summary>
    Private Sub ReadShellMetadata(filePath As String)
        Try
            ' Returns Nothing when the ProgID is not registered, which gives one "Nicht
            ' verfügbar." row instead of an exception.
            Dim appType As Type = Type.GetTypeFromProgID("Shell.Application")

            If appType Is Nothing Then
                AddItem("Windows", "Shell.Application", "Nicht verfügbar.")
                Return
            End If

            Dim shell As Object = Activator.CreateInstance(appType)
            Dim folderPath As String = Path.GetDirectoryName(filePath)
            Dim fileName As String = Path.GetFileName(filePath)

            ' Shell.NameSpace opens the folder and Folder.ParseName (below) finds the file inside
            ' it. Both return Nothing on failure, and each case gets its own row before returning.
            Dim folder As Object = appType.InvokeMember(
                "NameSpace",
                BindingFlags.InvokeMethod,
                Nothing,
                shell,
                New Object() {folderPath})

            If folder Is Nothing Then
                AddItem("Windows", "Shell-Ordner", "Konnte Ordner nicht öffnen.")
                Return
            End If

            ' The type is taken from the live COM folder object so later InvokeMember calls go
            ' through its dispatch interface.
            Dim folderType As Type = folder.[GetType]()

            Dim item As Object = folderType.InvokeMember(
                "ParseName",
                BindingFlags.InvokeMethod,
                Nothing,
                folder,
                New Object() {fileName})

            If item Is Nothing Then
                AddItem("Windows", "Shell-Datei", "Konnte Datei nicht lesen.")
                Return
            End If

            ' Probes detail columns 0 through 320 of the folder. Empty or missing columns are
            ' skipped below, so the loop adds only as many rows as the shell fills in.
            For i As Integer = 0 To 320
                ' GetDetailsOf with Nothing as the item returns the column's header name; the same
                ' call with the parsed item returns that file's value for the column.
                Dim keyObj As Object = folderType.InvokeMember(
                    "GetDetailsOf",
                    BindingFlags.InvokeMethod,
                    Nothing,
                    folder,
                    New Object() {Nothing, i})

                Dim valueObj As Object = folderType.InvokeMember(
                    "GetDetailsOf",
                    BindingFlags.InvokeMethod,
                    Nothing,
                    folder,
                    New Object() {item, i})

                ' A Nothing result becomes "" before Trim, so a missing header or value never
                ' throws here.
                Dim key As String = If(keyObj, "").ToString().Trim()

                If valueObj Is Nothing Then
                    valueObj = ""
                End If

                Dim value As String = valueObj.ToString().Trim()

                ' A row needs both a column name and a value. Columns the file has no data for
                ' return empty strings and are dropped.
                If Not String.IsNullOrWhiteSpace(key) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                    AddItem("Windows-Details", key, value)
                End If
            Next

        Catch ex As System.Exception
            ' Any COM or reflection failure ends the loop. Rows already added stay, followed by
            ' one Fehler row.
            AddItem("Windows-Details", "Fehler", ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The only way rows enter _items, so every row has a risk and a description. A Nothing value
    ''' is stored as "", and both rating functions also handle Nothing.
    ''' </summary>
    Private Sub AddItem(category As String, name As String, value As String)
        Dim risk As String = AnalyzeRisk(category, name, value)
        Dim desc As String = BuildRiskDescription(category, name, value, risk)

        _items.Add(New MetadataItem With {
        .Risk = risk,
        .Category = category,
        .Name = name,
        .Value = If(value, ""),
        .Description = desc
    })
    End Sub

    ''' <summary>
    ''' Rates one row by testing lowercase substrings of category and name, plus patterns in the
    ''' value, in strict order; the first match wins. For example "Erstellt lokal" is not caught by
    ''' the earlier "erstellt von" test but matches "erstellt", so it becomes Mittel. Moving a block
    ''' changes the ratings of rows that match more than one block.
    ''' </summary>
    Private Function AnalyzeRisk(category As String, name As String, value As String) As String
        Dim c As String = If(category, "").ToLowerInvariant()
        Dim n As String = If(name, "").ToLowerInvariant()
        Dim v As String = If(value, "").Trim()

        ' 🟣 EXTREM KRITISCH
        If c.Contains("gps") OrElse
       n.Contains("gps") OrElse
       n.Contains("latitude") OrElse
       n.Contains("longitude") OrElse
       n.Contains("altitude") OrElse
       n.Contains("breitengrad") OrElse
       n.Contains("längengrad") OrElse
       n.Contains("laengengrad") Then
            Return "Extrem kritisch"
        End If

        ' 🔴 HOCH
        If n.Contains("copyright") OrElse
       n.Contains("urheber") OrElse
       n.Contains("rechte") OrElse
       n.Contains("author") OrElse
       n.Contains("autor") OrElse
       n.Contains("creator") OrElse
       n.Contains("erstellt von") OrElse
       n.Contains("last saved by") OrElse
       n.Contains("zuletzt gespeichert von") OrElse
       n.Contains("company") OrElse
       n.Contains("firma") OrElse
       n.Contains("owner") OrElse
       n.Contains("besitzer") OrElse
       n.Contains("computer") OrElse
       n.Contains("device") OrElse
       n.Contains("gerät") OrElse
       n.Contains("geraet") OrElse
       n.Contains("username") OrElse
       n.Contains("benutzer") OrElse
       n.Contains("account") OrElse
       n.Contains("serial") OrElse
       n.Contains("seriennummer") Then
            ' The value-pattern checks come after the name checks above, so a GPS or author row
            ' keeps its rating whatever its value.
            Return "Hoch"
        End If

        ' Any value shaped like an e-mail address, a web address or a person's name is rated Hoch,
        ' whatever its name; an otherwise harmless row can be raised by its content alone.
        If LooksLikeEmail(v) OrElse LooksLikeDomain(v) OrElse LooksLikePersonName(v) Then
            Return "Hoch"
        End If

        ' Device and software names are also Hoch. Because "model" is a substring test, "Kamera",
        ' "Model" and any name containing "model" land here.
        If n.Contains("camera") OrElse
       n.Contains("kamera") OrElse
       n.Contains("model") OrElse
       n.Contains("modell") OrElse
       n.Contains("manufacturer") OrElse
       n.Contains("hersteller") OrElse
       n.Contains("software") OrElse
       n.Contains("application") OrElse
       n.Contains("programm") Then
            Return "Hoch"
        End If

        ' 🟡 MITTEL
        If n.Contains("date taken") OrElse
       n.Contains("aufnahmedatum") OrElse
       n.Contains("datetimeoriginal") OrElse
       n.Contains("datetimedigitized") OrElse
       n.Contains("creation time") OrElse
       n.Contains("erstellt") OrElse
       n.Contains("geändert") OrElse
       n.Contains("geaendert") OrElse
       n.Contains("letzter zugriff") Then
            ' Timestamp names are Mittel. "Datei"/"Erstellt lokal" lands here because the Hoch
            ' blocks above did not match.
            Return "Mittel"
        End If

        If n.Contains("comment") OrElse
       n.Contains("kommentar") OrElse
       n.Contains("subject") OrElse
       n.Contains("titel") OrElse
       n.Contains("title") OrElse
       n.Contains("tag") OrElse
       n.Contains("keyword") OrElse
       n.Contains("description") OrElse
       n.Contains("beschreibung") OrElse
       n.Contains("rating") Then
            Return "Mittel"
        End If

        ' 🟠 NIEDRIG
        If n.Contains("sha-256") OrElse
       c.Contains("hash") OrElse
       c.Contains("signatur") OrElse
       n.Contains("header") Then
            ' Hash and signature rows are Niedrig by category, unless a name or value pattern
            ' above matched first.
            Return "Niedrig"
        End If

        ' ⚪ VÖLLIG NORMAL
        If n.Contains("breite") OrElse
       n.Contains("höhe") OrElse
       n.Contains("hoehe") OrElse
       n.Contains("width") OrElse
       n.Contains("height") OrElse
       n.Contains("dpi") OrElse
       n.Contains("pixelformat") OrElse
       n.Contains("bits pro pixel") OrElse
       n.Contains("frames") OrElse
       n.Contains("decoder") OrElse
       n.Contains("größe") OrElse
       n.Contains("groesse") OrElse
       n.Contains("size") OrElse
       n.Contains("erweiterung") OrElse
       n.Contains("existiert") Then
            ' Technical image and size fields. Since this block comes after the Mittel "tag" and
            ' "title" tests, a name containing both kinds of word is rated Mittel.
            Return "Völlig normal"
        End If

        ' Windows-Details rows that match none of the name tests above fall to Niedrig, which is
        ' also the level for every other unmatched row.
        If c.Contains("windows-details") Then
            Return "Niedrig"
        End If

        Return "Niedrig"
    End Function

    ''' <summary>
    ''' Picks one explanation text for a row. Only Extrem kritisch and Völlig normal depend on the
    ''' risk passed in; everything else is found again from name and value, in an order that differs
    ''' from AnalyzeRisk's. A Hoch row named "Kamera" therefore gets the device text, while a Hoch
    ''' row rated for its e-mail-like value gets the e-mail text.
    ''' </summary>
    Private Function BuildRiskDescription(category As String, name As String, value As String, risk As String) As String
        Dim c As String = If(category, "").ToLowerInvariant()
        Dim n As String = If(name, "").ToLowerInvariant()
        Dim v As String = If(value, "").Trim()

        If risk = "Extrem kritisch" Then
            Return "Kann Standortdaten oder genaue Ortsinformationen enthalten. Für Privatsphäre besonders relevant."
        End If

        If n.Contains("copyright") OrElse n.Contains("urheber") OrElse n.Contains("rechte") Then
            Return "Kann echte Namen, Firmen oder Urheber enthalten. Für öffentliche Weitergabe privacy-relevant."
        End If

        If LooksLikeEmail(v) Then
            Return "Der Wert sieht wie eine Mailadresse aus. Direkter Personen- oder Kontaktbezug."
        End If

        If LooksLikeDomain(v) Then
            Return "Der Wert sieht wie eine Domain/Webadresse aus. Kann Firma, Projekt oder Herkunft verraten."
        End If

        If LooksLikePersonName(v) Then
            Return "Der Wert sieht wie ein Klarname aus. Direkter Personenbezug möglich."
        End If

        If n.Contains("author") OrElse n.Contains("autor") OrElse n.Contains("benutzer") OrElse n.Contains("username") Then
            Return "Kann Personenbezug enthalten, zum Beispiel Windows-, Office- oder Konto-Namen."
        End If

        If n.Contains("company") OrElse n.Contains("firma") OrElse n.Contains("owner") OrElse n.Contains("besitzer") Then
            Return "Kann Rückschlüsse auf Firma, Besitzer oder Arbeitsumgebung erlauben."
        End If

        If n.Contains("camera") OrElse n.Contains("kamera") OrElse n.Contains("model") OrElse n.Contains("modell") OrElse
   n.Contains("manufacturer") OrElse n.Contains("hersteller") Then
            Return "Kann das verwendete Gerät oder einen Gerätefingerprint sichtbar machen."
        End If

        If n.Contains("software") OrElse n.Contains("application") OrElse n.Contains("programm") Then
            Return "Zeigt, mit welcher Software die Datei erzeugt oder bearbeitet wurde."
        End If

        If n.Contains("date") OrElse n.Contains("datum") OrElse n.Contains("erstellt") OrElse
   n.Contains("geändert") OrElse n.Contains("geaendert") Then
            Return "Zeitstempel können Aktivitäten, Aufnahmezeit oder Bearbeitungsverlauf verraten."
        End If

        If n.Contains("comment") OrElse n.Contains("kommentar") OrElse n.Contains("title") OrElse n.Contains("titel") OrElse
   n.Contains("keyword") OrElse n.Contains("tag") OrElse n.Contains("description") Then
            Return "Freitextfelder können Namen, Projekte, Orte oder interne Hinweise enthalten."
        End If

        If c.Contains("hash") Then
            Return "Technischer Fingerabdruck der Datei. Nicht direkt privat, aber eindeutig zur Datei."
        End If

        If c.Contains("signatur") Then
            Return "Technische Erkennung des Dateityps anhand der ersten Bytes."
        End If

        ' Reached only when no name, value or category test above matched; the risk then decides
        ' between the harmless text and the generic fallback.
        If risk = "Völlig normal" Then
            Return "Technische Basisinformation. Für die Funktion der Datei meist normal und harmlos."
        End If

        Return "Zusatzinformation. Je nach Inhalt kann sie für Privatsphäre oder Forensik relevant sein."
    End Function

    Private Function LooksLikeEmail(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim v As String = value.Trim()
        Return v.Contains("@") AndAlso v.Contains(".") AndAlso Not v.Contains(" ")
    End Function

    Private Function LooksLikeDomain(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim v As String = value.Trim().ToLowerInvariant()

        If v.StartsWith("http://") OrElse v.StartsWith("https://") OrElse v.StartsWith("www.") Then
            Return True
        End If

        If v.Contains(" ") Then Return False

        Return v.EndsWith(".de") OrElse
               v.EndsWith(".com") OrElse
               v.EndsWith(".net") OrElse
               v.EndsWith(".org") OrElse
               v.EndsWith(".eu") OrElse
               v.EndsWith(".io")
    End Function

    ''' <summary>
    ''' Heuristic for a real name: 5 to 80 characters, none of @ \ / : = _, two to four
    ''' space-separated words, and at least two words that start with an uppercase letter and are at
    ''' least two characters long.
    ''' </summary>
    Private Function LooksLikePersonName(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim v As String = value.Trim()

        If v.Length < 5 OrElse v.Length > 80 Then Return False
        ' These characters exclude paths, URLs, times, key=value text and identifiers with
        ' underscores, so a timestamp row such as "... 12:30:00" is never taken for a name.
        If v.Contains("@") OrElse v.Contains("\") OrElse v.Contains("/") OrElse
   v.Contains(":") OrElse v.Contains("=") OrElse v.Contains("_") Then
            Return False
        End If

        Dim parts() As String = v.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' One word such as "Archive" or five words or more fail here, before the capital-letter
        ' count.
        If parts.Length < 2 OrElse parts.Length > 4 Then Return False

        Dim upperStartCount As Integer = 0

        For Each part As String In parts
            ' Example: "Blue Sky Photo" has three words, each starting with a capital and at least
            ' two letters long, so the count is 3 and the value counts as a name; "Blue sky photo"
            ' counts 1 and does not.
            If part.Length >= 2 AndAlso Char.IsLetter(part(0)) AndAlso Char.IsUpper(part(0)) Then
                upperStartCount += 1
            End If
        Next

        Return upperStartCount >= 2
    End Function


    ''' <summary>
    ''' Recounts all rows on each call instead of tracking counts as rows are added, so it stays
    ''' correct however _items was changed.
    ''' </summary>
    Private Sub UpdateSummary()
        txtCount.Text = _items.Count.ToString("N0") & " Einträge"

        Dim normal As Integer = 0
        Dim niedrig As Integer = 0
        Dim mittel As Integer = 0
        Dim hoch As Integer = 0
        Dim extrem As Integer = 0

        ' The Case strings must match AnalyzeRisk's return values exactly; a row with any other
        ' text would count in the total but not in any level.
        For Each item As MetadataItem In _items
            Select Case item.Risk
                Case "Völlig normal" : normal += 1
                Case "Niedrig" : niedrig += 1
                Case "Mittel" : mittel += 1
                Case "Hoch" : hoch += 1
                Case "Extrem kritisch" : extrem += 1
            End Select
        Next

        ' The overall level is the highest level with at least one row. For example 0 extreme and
        ' 2 high gives "HOCH" whatever the lower counts are, and an empty list stays "NORMAL".
        Dim gesamt As String = "NORMAL"
        If extrem > 0 Then
            gesamt = "EXTREM KRITISCH"
        ElseIf hoch > 0 Then
            gesamt = "HOCH"
        ElseIf mittel > 0 Then
            gesamt = "MITTEL"
        ElseIf niedrig > 0 Then
            gesamt = "NIEDRIG"
        End If

        txtSummary.Text = "Privacy-Risiko: " & gesamt &
              "  |  Extrem: " & extrem &
              "  Hoch: " & hoch &
              "  Mittel: " & mittel &
              "  Niedrig: " & niedrig &
              "  Normal: " & normal
    End Sub

    ''' <summary>
    ''' Compares the header with fixed magic-byte prefixes in a set order and returns the first
    ''' match. Each test checks the header is long enough before indexing, so short headers from
    ''' tiny files cannot throw.
    ''' </summary>
    Private Function DetectFileSignature(bytes As Byte()) As String
        If bytes.Length >= 8 AndAlso bytes(0) = &H89 AndAlso bytes(1) = &H50 AndAlso bytes(2) = &H4E AndAlso bytes(3) = &H47 AndAlso
           bytes(4) = &HD AndAlso bytes(5) = &HA AndAlso bytes(6) = &H1A AndAlso bytes(7) = &HA Then
            Return "PNG-Bild"
        End If

        ' Shorter prefixes such as the two-byte BMP and EXE tests come after longer ones, but a
        ' file that only shares the first bytes of a longer signature can still end up here.
        If bytes.Length >= 3 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HD8 AndAlso bytes(2) = &HFF Then
            Return "JPEG-Bild"
        End If

        If bytes.Length >= 4 AndAlso bytes(0) = &H47 AndAlso bytes(1) = &H49 AndAlso bytes(2) = &H46 AndAlso bytes(3) = &H38 Then
            Return "GIF-Bild"
        End If

        If bytes.Length >= 2 AndAlso bytes(0) = &H42 AndAlso bytes(1) = &H4D Then
            Return "BMP-Bild"
        End If

        If bytes.Length >= 4 AndAlso bytes(0) = &H25 AndAlso bytes(1) = &H50 AndAlso bytes(2) = &H44 AndAlso bytes(3) = &H46 Then
            Return "PDF-Dokument"
        End If

        If bytes.Length >= 4 AndAlso bytes(0) = &H50 AndAlso bytes(1) = &H4B AndAlso bytes(2) = &H3 AndAlso bytes(3) = &H4 Then
            Return "ZIP/OpenXML-Container"
        End If

        If bytes.Length >= 4 AndAlso bytes(0) = &H52 AndAlso bytes(1) = &H61 AndAlso bytes(2) = &H72 AndAlso bytes(3) = &H21 Then
            Return "RAR-Archiv"
        End If

        If bytes.Length >= 4 AndAlso bytes(0) = &H37 AndAlso bytes(1) = &H7A AndAlso bytes(2) = &HBC AndAlso bytes(3) = &HAF Then
            Return "7z-Archiv"
        End If

        If bytes.Length >= 2 AndAlso bytes(0) = &H4D AndAlso bytes(1) = &H5A Then
            Return "Windows EXE/DLL"
        End If

        ' Returned for any header, including very short ones, that matches none of the prefixes.
        Return "Unbekannt oder nicht anhand der ersten Bytes erkannt"
    End Function

    ''' <summary>
    ''' Builds a text view of the header that keeps printable ASCII as is and shows every other byte
    ''' as "." so control bytes cannot disturb the grid cell.
    ''' </summary>
    Private Function ToSafeAscii(bytes As Byte()) As String
        Dim sb As New StringBuilder()

        For Each b As Byte In bytes
            If b >= 32 AndAlso b <= 126 Then
                sb.Append(ChrW(b))
            Else
                sb.Append("."c)
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Turns a GetQuery result into display text. Strings pass through, Nothing becomes "", and an
    ''' unrecognised object falls back to ToString.
    ''' </summary>
    Private Function FormatMetadataValue(value As Object) As String
        If value Is Nothing Then Return ""

        If TypeOf value Is String Then
            Return CStr(value)
        End If

        ' Each array element is formatted by this same function, so nested arrays flatten into one
        ' comma-separated list; for example a three-part GPS coordinate becomes three values
        ' joined by ", ".
        If TypeOf value Is Array Then
            Dim parts As New List(Of String)()
            For Each item As Object In DirectCast(value, Array)
                parts.Add(FormatMetadataValue(item))
            Next
            Return String.Join(", ", parts)
        End If

        ' A raw binary blob is shown only by its type name rather than its bytes.
        If TypeOf value Is BitmapMetadataBlob Then
            Return "BitmapMetadataBlob"
        End If

        Return value.ToString()
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is under 1024 or the unit list runs out, so sizes past
    ''' terabytes stay in TB. For example 1048576 divides twice, gives 1 and shows "1 MB"; 0 shows
    ''' "0 B".
    ''' </summary>
    Private Function FormatBytes(bytes As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = bytes
        Dim index As Integer = 0

        While size >= 1024 AndAlso index < units.Length - 1
            size /= 1024
            index += 1
        End While

        ' "0.##" keeps at most two decimals and drops trailing zeros, and the decimal separator
        ' follows the current culture.
        Return size.ToString("0.##") & " " & units(index)
    End Function
End Class
