' Lists a folder's subfolders and its .hca/.hcf files as browser items, then fills those items
' from the information read for each file and turns them into archive entry lists and detail rows.
' ReadDirectory builds the listing with only name, path, kind and size. ApplyInformation must run
' on an item before BuildArchiveItems, because that method reads the item's Information.
' BuildDetails chooses its rows by whether the item holds an archive entry, a single file's
' information or an archive's information.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Public NotInheritable Class FileBrowserDirectory
    Public Property FullPath As String
    Public ReadOnly Property Folders As New List(Of FileBrowserFolder)
    Public ReadOnly Property Files As New List(Of FileBrowserItem)
    ''' <summary>
    ''' Counts entries that threw an I/O or access error while being handled, so the caller can
    ''' report them instead of failing the whole listing.
    ''' </summary>
    Public Property SkippedCount As Integer
End Class

Public NotInheritable Class FileBrowserFolder
    Public Property Name As String
    Public Property FullPath As String
End Class

Public NotInheritable Class FileBrowserItem
    Public Property PhysicalPath As String
    Public Property PhysicalName As String
    Public Property DisplayName As String
    Public Property IsArchive As Boolean
    Public Property Kind As String
    Public Property SizeText As String
    ''' <summary>
    ''' Keeps this default until ApplyInformation or BuildArchiveItems sets a status.
    ''' </summary>
    Public Property Status As String = "Nicht gelesen"
    Public Property Message As String
    Public Property Information As FileInformationResult
    ''' <summary>
    ''' Set only on items made by BuildArchiveItems, which sends BuildDetails down its entry branch.
    ''' </summary>
    Public Property Entry As FileInformationEntry
End Class

Public NotInheritable Class FileBrowserReader
    Private Sub New()
    End Sub

    Public Shared Function ReadDirectory(folder As String, cancellation As CancellationToken) As FileBrowserDirectory
        ' Checked once before touching the disk and again for each entry, so cancellation can stop
        ' a long listing partway through.
        cancellation.ThrowIfCancellationRequested()

        Dim directory As New DirectoryInfo(Path.GetFullPath(folder))
        If Not directory.Exists Then
            Throw New DirectoryNotFoundException("Der Ordner ist nicht verfügbar.")
        End If

        Dim result As New FileBrowserDirectory With {
            .FullPath = directory.FullName
        }

        For Each item In directory.EnumerateFileSystemInfos()
            cancellation.ThrowIfCancellationRequested()
            ' An error while handling one entry only raises SkippedCount, so the rest of the
            ' listing still succeeds.
            Try
                If item.Attributes.HasFlag(FileAttributes.Directory) Then
                    result.Folders.Add(New FileBrowserFolder With {
                        .Name = item.Name,
                        .FullPath = item.FullName
                    })
                Else
                    ' Only .hca (archive) and .hcf (single file) are listed, compared without
                    ' regard to case; any other file is passed over without counting as skipped.
                    Dim isArchive = String.Equals(item.Extension, ".hca", StringComparison.OrdinalIgnoreCase)
                    If Not isArchive AndAlso Not String.Equals(item.Extension, ".hcf", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    ' An entry that does not carry the Directory attribute is a FileInfo here, so
                    ' this cast gives access to Length.
                    Dim file = CType(item, FileInfo)
                    result.Files.Add(New FileBrowserItem With {
                        .PhysicalPath = file.FullName,
                        .PhysicalName = file.Name,
                        .DisplayName = file.Name,
                        .IsArchive = isArchive,
                        .Kind = If(isArchive, "Archiv", "Datei"),
                        .SizeText = FormatSize(CULng(file.Length))
                    })
                End If
            Catch exception As IOException
                result.SkippedCount += 1
            Catch exception As UnauthorizedAccessException
                result.SkippedCount += 1
            End Try
        Next

        ' Both lists are sorted by ordinal, case-insensitive name, so the order does not depend on
        ' the enumeration order or on culture.
        result.Folders.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.Name, b.Name))
        result.Files.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.PhysicalName, b.PhysicalName))
        Return result
    End Function

    Public Shared Sub ApplyInformation(item As FileBrowserItem, information As FileInformationResult)
        item.Information = information
        ' Resets the name first, so a repeated call does not keep a name taken from earlier
        ' information.
        item.DisplayName = item.PhysicalName
        Dim successfulEntries = information.Entries.Where(Function(entry) entry.IsSuccess).ToList()

        If item.IsArchive Then
            Dim archiveNames = successfulEntries.
                Where(Function(entry) entry.Metadata IsNot Nothing).
                Select(Function(entry) entry.Metadata.ArchiveName).
                Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
                Distinct(StringComparer.Ordinal).
                ToList()
            Dim archiveIDs = successfulEntries.
                Where(Function(entry) entry.Metadata IsNot Nothing).
                Select(Function(entry) entry.Metadata.ArchiveId).
                Where(Function(id) Not String.IsNullOrWhiteSpace(id)).
                Distinct(StringComparer.Ordinal).
                ToList()

            ' An archive takes its stored name only when all readable entries agree on exactly one
            ' non-blank name.
            If archiveNames.Count = 1 Then
                item.DisplayName = archiveNames(0)
            End If
            item.Message = ArchiveSummary(information)
            ' Conflicting names or IDs undo the chosen name. For example, one name but two
            ' distinct IDs still shows the disk name and the mismatch status.
            If archiveNames.Count > 1 OrElse archiveIDs.Count > 1 Then
                item.DisplayName = item.PhysicalName
                item.Status = "Zuordnung abweichend"
                item.Message &= " Die lesbaren Einträge enthalten unterschiedliche Archivnamen oder Archiv-IDs."
            Else
                ' With 5 entries and 3 read, the status is partial. It is also partial when all 5
                ' were read but listing stopped early. Zero successful entries means unreadable.
                item.Status = If(successfulEntries.Count = 0, "Nicht lesbar", If(successfulEntries.Count < information.Entries.Count OrElse information.StoppedEarly, "Teilweise gelesen", "Informationen gelesen"))
            End If
        Else
            ' A single file reports only its first entry. With no entries, Status and Message stay
            ' as they were.
            Dim first = information.Entries.FirstOrDefault()
            If first IsNot Nothing Then
                item.Status = first.Status
                item.Message = first.Message
                If first.IsSuccess Then
                    item.DisplayName = first.DisplayName
                End If
            End If
        End If
    End Sub

    Public Shared Function ArchiveSummary(information As FileInformationResult) As String
        Dim successful = information.Entries.Where(Function(entry) entry.IsSuccess).Count()
        ' With 4 entries and 3 successful, this gives "4 Einträge · 3 gelesen · 1 nicht lesbar."
        ' followed by the content note.
        Dim result =
            $"{information.Entries.Count} Einträge · {successful} gelesen · {information.Entries.Count - successful} nicht lesbar. " &
            "Dateiinhalt nicht vollständig geprüft."
        If information.StoppedEarly Then
            result &= " Wegen eines Strukturfehlers konnten nicht alle Einträge aufgelistet werden."
        End If
        Return result
    End Function

    ''' <summary>
    ''' Makes one row item per archive entry. Each row shares the archive's physical path and name,
    ''' so its details still show where the archive lies. Unreadable entries, or entries without a
    ''' header, show "–" as their size.
    ''' </summary>
    Public Shared Function BuildArchiveItems(archive As FileBrowserItem) As List(Of FileBrowserItem)
        Return archive.Information.Entries.Select(
            Function(entry) New FileBrowserItem With {
                .PhysicalPath = archive.PhysicalPath,
                .PhysicalName = archive.PhysicalName,
                .DisplayName = entry.DisplayName,
                .Kind = "Eintrag",
                .Status = entry.Status,
                .Message = entry.Message,
                .Entry = entry,
                .SizeText = If(entry.IsSuccess AndAlso entry.Header IsNot Nothing, FormatSize(entry.Header.ContentLength), "–")
            }).ToList()
    End Function

    Public Shared Function BuildDetails(item As FileBrowserItem) As List(Of FileInformationRow)
        Dim rows As New List(Of FileInformationRow) From {
            New FileInformationRow With {.Label = "Name auf Datenträger", .Value = item.PhysicalName},
            New FileInformationRow With {.Label = "Speicherort", .Value = item.PhysicalPath}
        }

        ' Order matters: an entry item must be caught before the IsArchive test, because entry
        ' items are not flagged as archives.
        If item.Entry IsNot Nothing Then
            rows.Add(New FileInformationRow With {.Label = "Archiveintrag", .Value = item.Entry.Index.ToString(CultureInfo.CurrentCulture)})
            rows.AddRange(FileInformationReader.BuildDisplayRows(item.Entry))
        ElseIf item.Information IsNot Nothing AndAlso Not item.IsArchive Then
            rows.AddRange(FileInformationReader.BuildDisplayRows(item.Information.Entries.FirstOrDefault()))
        ElseIf item.Information IsNot Nothing Then
            ' Entries without metadata are left out, so a name or ID counts only if it comes from
            ' a readable entry. Several distinct values are shown one per line.
            Dim successfulEntries = item.Information.Entries.Where(Function(entry) entry.IsSuccess AndAlso entry.Metadata IsNot Nothing).ToList()
            Dim archiveNames = successfulEntries.
                Select(Function(entry) entry.Metadata.ArchiveName).
                Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
                Distinct(StringComparer.Ordinal).
                ToList()
            Dim archiveIDs = successfulEntries.
                Select(Function(entry) entry.Metadata.ArchiveId).
                Where(Function(id) Not String.IsNullOrWhiteSpace(id)).
                Distinct(StringComparer.Ordinal).
                ToList()

            rows.Add(New FileInformationRow With {
                .Label = "Archivname (lesbare Einträge)",
                .Value = If(archiveNames.Count = 0, "Nicht gesetzt / nicht lesbar", String.Join(Environment.NewLine, archiveNames))
            })
            rows.Add(New FileInformationRow With {
                .Label = "Archiv-ID (lesbare Einträge)",
                .Value = If(archiveIDs.Count = 0, "Nicht gesetzt / nicht lesbar", String.Join(Environment.NewLine, archiveIDs))
            })
            ' Counts every listed entry, readable or not.
            rows.Add(New FileInformationRow With {.Label = "Gefundene Einträge", .Value = item.Information.Entries.Count.ToString(CultureInfo.CurrentCulture)})
        End If

        Return rows
    End Function

    Private Shared Function FormatSize(length As ULong) As String
        ' Sizes below 1024 bytes are shown whole. Larger sizes are divided to one decimal in the
        ' current culture. For example, 1,536 bytes gives 1.5 KiB, and 3,145,728 gives 3.0 MiB.
        If length < 1024UL Then Return length.ToString(CultureInfo.CurrentCulture) & " B"
        If length < 1024UL * 1024UL Then Return (length / 1024R).ToString("N1", CultureInfo.CurrentCulture) & " KiB"
        If length < 1024UL * 1024UL * 1024UL Then Return (length / (1024R * 1024)).ToString("N1", CultureInfo.CurrentCulture) & " MiB"
        Return (length / (1024R * 1024 * 1024)).ToString("N1", CultureInfo.CurrentCulture) & " GiB"
    End Function
End Class
