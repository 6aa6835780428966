' A WPF user control that gathers files into one collection session, through file and folder
' dialogs or drag and drop, and shows them in a grid bound to the session's items. Every path
' passes through IsAllowedFile before it reaches the session, so the current FilterMode decides
' what can be added. Each action that may change the collection ends in NotifyCollectionChanged,
' which refreshes the summary line and then raises CollectionChanged for the host. The collapse
' button only raises ToggleRequested, and the host reports the resulting state back through
' SetToggleState.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services
Imports WPFLernenUI.Heimdall.Helpers

Partial Public Class DataCollectionView
    Inherits UserControl

    Public Enum CollectionFilterMode
        EncryptInput
        DecryptInput
    End Enum

    ''' <summary>
    ''' One session for the control's lifetime; the grid is bound to its Items once, so the instance
    ''' must never be replaced.
    ''' </summary>
    Private ReadOnly _session As New CollectionSession()

    Public Event CollectionChanged As EventHandler
    Public Event ToggleRequested As EventHandler
    Public Property FilterMode As CollectionFilterMode = CollectionFilterMode.EncryptInput

    Public Sub New()
        InitializeComponent()
        dgCollection.ItemsSource = _session.Items
        ' Fills the summary line before the user has done anything.
        UpdateSummaryText()
    End Sub

    Public ReadOnly Property CollectionSession As CollectionSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>
    ''' Only changes the arrow glyph and does nothing while the button is absent.
    ''' </summary>
    Public Sub SetToggleState(isCollapsed As Boolean)
        If btnToggleCollector IsNot Nothing Then
            btnToggleCollector.Content = If(isCollapsed, "▼", "▲")
        End If
    End Sub

    Private Sub btnToggleCollector_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent ToggleRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub btnAddFile_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New OpenFileDialog() With {
            .Title = "Dateien auswählen",
            .Multiselect = True,
            .Filter = BuildDialogFilter()
        }
        ' ShowDialog returns a nullable Boolean, so a cancel (False) or Nothing both leave the
        ' collection untouched.
        If ofd.ShowDialog() = True Then
            AddAllowedFiles(ofd.FileNames)
            NotifyCollectionChanged()
        End If
    End Sub

    Private Sub btnAddFolder_Click(sender As Object, e As RoutedEventArgs)
        ' Use OpenFolderDialog to select a directory
        Dim fbd As New OpenFolderDialog() With {
            .Title = "Ordner auswählen"
        }
        If fbd.ShowDialog() = True Then
            AddAllowedFolder(fbd.FolderName)
            NotifyCollectionChanged()
        End If
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs)
        ' The selection is copied to a list first, so removing items from the bound collection
        ' cannot disturb the enumeration of SelectedItems.
        Dim selectedItems As List(Of CollectionItem) = dgCollection.SelectedItems.Cast(Of CollectionItem)().ToList()
        _session.RemoveItems(selectedItems)
        NotifyCollectionChanged()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        _session.Clear()
        NotifyCollectionChanged()
    End Sub

    Private Sub Root_DragOver(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
        ' Marking the event handled keeps other handlers from overriding the chosen effect.
        e.Handled = True
    End Sub

    Private Sub Root_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim paths As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Paths that are neither an existing file nor an existing folder are skipped. The
            ' notification fires once after the whole drop, even when nothing was added.
            For Each droppedPath As String In paths
                If File.Exists(droppedPath) Then
                    AddAllowedFile(droppedPath)
                ElseIf Directory.Exists(droppedPath) Then
                    AddAllowedFolder(droppedPath)
                End If
            Next
            NotifyCollectionChanged()
        End If
    End Sub

    Private Sub AddAllowedFiles(filePaths As IEnumerable(Of String))
        If filePaths Is Nothing Then Return
        For Each filePath As String In filePaths
            AddAllowedFile(filePath)
        Next
    End Sub

    Private Sub AddAllowedFile(filePath As String)
        If Not IsAllowedFile(filePath) Then Return
        _session.AddFile(filePath)
    End Sub

    Private Sub AddAllowedFolder(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then Return
        If Not Directory.Exists(folderPath) Then Return

        ' The search covers all readable subfolders, and only the filtered files are handed on. The folder
        ' entry itself is not added.
        Dim searchOptions As New EnumerationOptions() With {
            .RecurseSubdirectories = True,
            .IgnoreInaccessible = True,
            .MatchType = MatchType.Win32,
            .AttributesToSkip = CType(0, FileAttributes)
        }
        ' Setting AttributesToSkip to zero includes hidden and system files, and "*.*" with Win32
        ' matching also finds names without an extension. For a folder holding a.txt and b.hcf,
        ' EncryptInput passes only a.txt and DecryptInput passes only b.hcf.
        Dim files As IEnumerable(Of String) = Directory.GetFiles(folderPath, "*.*", searchOptions).Where(Function(f) IsAllowedFile(f))
        _session.AddFiles(files)
    End Sub

    Private Function IsAllowedFile(pathValue As String) As Boolean
        If String.IsNullOrWhiteSpace(pathValue) Then Return False

        ' GetExtension keeps the dot and returns an empty string when there is no extension.
        ' Lowercasing lets ".HCF" match, and a file named "report" is accepted for encryption but
        ' refused for decryption.
        Dim extension As String = Path.GetExtension(pathValue).ToLowerInvariant()

        Select Case FilterMode
            Case CollectionFilterMode.EncryptInput
                Return extension <> ".hcf" AndAlso extension <> ".hca"
            Case CollectionFilterMode.DecryptInput
                Return extension = ".hcf"
        End Select

        ' Reached only for a FilterMode outside the enum, which then rejects every file.
        Return False
    End Function

    Private Function BuildDialogFilter() As String
        Select Case FilterMode
            Case CollectionFilterMode.EncryptInput
                ' This dialog also lists .hcf and .hca files, but AddAllowedFile drops them
                ' without notice.
                Return "Dateien (*.*)|*.*"
            Case CollectionFilterMode.DecryptInput
                Return "Heimdall-Dateien (*.hcf)|*.hcf"
        End Select

        Return "Alle Dateien (*.*)|*.*"
    End Function

    Private Sub NotifyCollectionChanged()
        UpdateSummaryText()
        RaiseEvent CollectionChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub UpdateSummaryText()
        ' The singular form is used only for exactly one item, so zero items read "0 Einträge".
        Dim countText As String = If(_session.ItemCount = 1, "1 Eintrag", $"{_session.ItemCount} Einträge")
        Dim sizeText As String = FileSizeHelper.FormatSize(_session.TotalSizeBytes)
        txtSummary.Text = $"{countText} | Gesamtgröße: {sizeText}"
    End Sub
End Class
