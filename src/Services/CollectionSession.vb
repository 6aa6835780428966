' Keeps an observable list of picked files plus a case-insensitive set of their normalized paths,
' which AddFile uses to skip files already listed. AddFiles and AddFolder pass each path to
' AddFile, and RemoveItems and Clear keep the set in step with the list. Blank, missing or
' unreadable paths are skipped silently.
Imports System.Collections.ObjectModel
Imports WPFLernenUI.Heimdall.Models

Namespace Services
Public Class CollectionSession
    Private ReadOnly _items As New ObservableCollection(Of CollectionItem)()
    ''' <summary>
    ''' Ignoring case makes "C:\A.txt" and "c:\a.txt" one entry.
    ''' </summary>
    Private ReadOnly _knownPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Items As ObservableCollection(Of CollectionItem)
        Get
            Return _items
        End Get
    End Property

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _items.Count
        End Get
    End Property

    ''' <summary>
    ''' Items with no known size are left out, so sizes 100, unknown and 50 sum to 150.
    ''' </summary>
    Public ReadOnly Property TotalSizeBytes As Long
        Get
            Return _items.
                Where(Function(x) x.FileSizeBytes.HasValue).
                Sum(Function(x) x.FileSizeBytes.Value)
        End Get
    End Property

    Public Sub AddFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Return
        If Not IO.File.Exists(filePath) Then Return

        Dim normalizedPath = NormalizePath(filePath)
        If _knownPaths.Contains(normalizedPath) Then Return

        Try
            Dim fileInfo As New IO.FileInfo(filePath)
            Dim item As New CollectionItem() With {
                .SourcePath = fileInfo.FullName,
                .ItemType = CollectionItemType.File,
                .DisplayName = fileInfo.Name,
                .FileSizeBytes = fileInfo.Length
            }
            ' Both happen only after FileInfo has been read, so a file that throws changes neither
            ' the list nor the set.
            _items.Add(item)
            _knownPaths.Add(normalizedPath)
        Catch
            ' Ignorieren: defekte oder gesperrte Pfade überspringen, Sammlung bleibt konsistent.
        End Try
    End Sub

    Public Sub AddFiles(filePaths As IEnumerable(Of String))
        If filePaths Is Nothing Then Return

        For Each filePath In filePaths
            AddFile(filePath)
        Next
    End Sub

    Public Sub AddFolder(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then Return
        If Not IO.Directory.Exists(folderPath) Then Return

        Try
            Dim options As New IO.EnumerationOptions() With {
                .RecurseSubdirectories = True,
                .IgnoreInaccessible = True
            }

            ' IgnoreInaccessible skips folders that deny access; any other exception ends the
            ' loop, and files added so far are kept.
            For Each filePath In IO.Directory.EnumerateFiles(folderPath, "*", options)
                AddFile(filePath)
            Next
        Catch
            ' Ignorieren: unzugänglichen Ordnerteil überspringen.
        End Try
    End Sub

    Public Sub RemoveItems(itemsToRemove As IEnumerable(Of CollectionItem))
        If itemsToRemove Is Nothing Then Return

        ' Copying first lets callers pass Items itself without changing the sequence being
        ' enumerated.
        For Each item In itemsToRemove.ToList()
            _items.Remove(item)
            If Not String.IsNullOrWhiteSpace(item.SourcePath) Then
                _knownPaths.Remove(NormalizePath(item.SourcePath))
            End If
        Next
    End Sub

    Public Sub Clear()
        _items.Clear()
        _knownPaths.Clear()
    End Sub

    Public Function GetSnapshot() As List(Of CollectionItem)
        Return _items.ToList()
    End Function

    Private Function NormalizePath(pathValue As String) As String
        Try
            ' The trimmed full path is the dedup key; if GetFullPath rejects the input, the
            ' trimmed raw text is used instead.
            Return IO.Path.GetFullPath(pathValue).Trim()
        Catch
            Return pathValue.Trim()
        End Try
    End Function
End Class
End Namespace
