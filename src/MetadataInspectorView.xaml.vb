' A WPF user control lets the user pick one file by dialog or drag-and-drop, inspects its metadata
' on a separate STA thread and shows the resulting items in a grid with a detail pane. Every way
' of choosing a file leads into InspectPath, which uses _isChecking to stop a second check from
' starting while one runs. It clears the old results, awaits the background inspection, then fills
' the counters, the coverage text and the grid. RefreshItems rebuilds the grid from the cached
' _report when the technical checkbox is toggled, so the file is not read again.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Dialogs

Partial Public Class MetadataInspectorView : Inherits UserControl

    ''' <summary>
    ''' Set as the grid's ItemsSource once in the constructor and then cleared and refilled in
    ''' place, so the binding never needs resetting.
    ''' </summary>
    Private ReadOnly _visibleItems As New ObservableCollection(Of MetadataInspectionItem)
    ''' <summary>
    ''' Last successful report; it is Nothing while a check runs or after a failure, and
    ''' RefreshItems re-filters it without re-reading the file.
    ''' </summary>
    Private _report As MetadataInspectionReport
    Private _selectedFile As String
    ''' <summary>
    ''' True for the whole of InspectPath; each user entry point checks it, so inspections cannot
    ''' overlap.
    ''' </summary>
    Private _isChecking As Boolean

    Public Sub New()
        InitializeComponent()
        gridMetadata.ItemsSource = _visibleItems
    End Sub

    Private Sub ChooseFile_Click(sender As Object, e As RoutedEventArgs)
        If _isChecking Then Return

        Dim dialog As New OpenFileDialog() With {
            .Title = "Datei für die Metadatenanalyse auswählen",
            .Filter = "Alle Dateien (*.*)|*.*",
            .Multiselect = False,
            .CheckFileExists = True
        }

        ' ShowDialog returns a nullable Boolean; a cancelled dialog gives False and nothing
        ' happens.
        If dialog.ShowDialog() Then
            InspectPath(dialog.FileName)
        End If
    End Sub

    Private Sub Root_DragOver(sender As Object, e As DragEventArgs)
        ' Starts from no effect, so the cursor shows rejection unless exactly one existing file is
        ' dragged; Handled is set on every path.
        e.Effects = DragDropEffects.None
        If _isChecking Then
            e.Handled = True
            Return
        End If

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            ' Several files are refused, and so is a folder, because File.Exists is False for
            ' directories.
            If files IsNot Nothing AndAlso files.Length = 1 AndAlso File.Exists(files(0)) Then
                e.Effects = DragDropEffects.Copy
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub Root_Drop(sender As Object, e As DragEventArgs)
        If _isChecking OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return

        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        ' Repeats the DragOver conditions, so a drop of several files, a folder or a path that no
        ' longer exists is ignored.
        If files Is Nothing OrElse files.Length <> 1 OrElse Not File.Exists(files(0)) Then Return

        InspectPath(files(0))
        e.Handled = True
    End Sub

    Private Sub Analyze_Click(sender As Object, e As RoutedEventArgs)
        ' Re-reads the last chosen file from disk; it does nothing before a file has been chosen.
        If _isChecking OrElse String.IsNullOrWhiteSpace(_selectedFile) Then Return
        InspectPath(_selectedFile)
    End Sub

    Private Shared Function InspectOnStaThreadAsync(filePath As String) As Task(Of MetadataInspectionReport)
        ' RunContinuationsAsynchronously stops the awaiting code from running inline on the worker
        ' thread, so the Await in InspectPath resumes on the UI context.
        Dim completion As New TaskCompletionSource(Of MetadataInspectionReport)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' A dedicated thread is used because the apartment state must be set to STA before Start,
        ' which thread-pool threads do not allow.
        Dim worker As New System.Threading.Thread(
            Sub()
                Try
                    completion.TrySetResult(MetadataInspectionService.Inspect(filePath))
                Catch ex As Exception
                    ' The exception is stored in the task, so the Await rethrows it into
                    ' InspectPath's Catch block.
                    completion.TrySetException(ex)
                End Try
            End Sub) With {.IsBackground = True}
        worker.SetApartmentState(System.Threading.ApartmentState.STA)
        worker.Start()
        Return completion.Task
    End Function

    Private Sub ShowTechnical_Click(sender As Object, e As RoutedEventArgs)
        RefreshItems()
    End Sub

    Private Sub RefreshItems()
        _visibleItems.Clear()
        ResetDetail()

        If _report Is Nothing Then
            txtEmptyState.Visibility = Visibility.Visible
            txtEmptyState.Text = "Wähle eine Datei für die Analyse aus."
            Return
        End If

        ' A value of 0 counts as technical: such entries appear only when the checkbox is ticked.
        Dim showTechnical As Boolean = CBool(chkShowTechnical.IsChecked)
        ' Sorted with the highest severity first, then by category and name, so the row selected
        ' automatically below is the most severe entry.
        Dim visible = _report.Items _
            .OrderByDescending(Function(x) x.Severity) _
            .ThenBy(Function(x) x.Category) _
            .ThenBy(Function(x) x.Name)

        For Each item In visible
            If showTechnical OrElse item.Severity > 0 Then
                _visibleItems.Add(item)
            End If
        Next

        txtListStatus.Text = If(showTechnical,
            "Es werden alle bisher erkannten Einträge gezeigt, auch technische Eigenschaften.",
            "Es werden alle bisher erkannten potenziell problematischen Einträge gezeigt.")

        If _visibleItems.Count = 0 Then
            txtEmptyState.Text = If(showTechnical,
                "Im unterstützten Analyseumfang wurden keine Einträge gefunden.",
                "Keine Auffälligkeiten im bisher unterstützten Analyseumfang. Dies ist keine Entwarnung.")
            txtEmptyState.Visibility = Visibility.Visible
        Else
            txtEmptyState.Visibility = Visibility.Collapsed
            ' Setting SelectedIndex raises MetadataSelectionChanged, which fills the detail pane.
            gridMetadata.SelectedIndex = 0
        End If
    End Sub

    Private Sub MetadataSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item = TryCast(gridMetadata.SelectedItem, MetadataInspectionItem)
        If item Is Nothing Then
            ResetDetail()
            Return
        End If

        txtDetailName.Text = item.Name
        txtDetailCategory.Text = item.Category & "  ·  Quelle: " & item.Origin
        txtDetailValue.Text = item.Value
        txtDetailRisk.Text = "Einstufung: " & item.SeverityLabel
        txtDetailExplanation.Text = item.Explanation & Environment.NewLine & Environment.NewLine &
            "Die Einstufung ist eine Orientierung und keine abschließende Datenschutzprüfung."
    End Sub

    Private Sub ResetDetail()
        ' The null check turns this into a no-op while the detail elements do not exist yet.
        If txtDetailName IsNot Nothing Then
            txtDetailName.Text = "Eintrag auswählen"
            txtDetailCategory.Text = ""
            txtDetailValue.Text = "–"
            txtDetailRisk.Text = ""
            txtDetailExplanation.Text = "Wähle links einen Eintrag aus, um zu erfahren, welche Informationen er preisgeben kann."
        End If
    End Sub

    ''' <summary>
    ''' Async Sub runs without a caller awaiting it, so every exception must be caught inside the
    ''' method.
    ''' </summary>
    Private Async Sub InspectPath(filePath As String)
        If _isChecking Then Return

        _isChecking = True
        _selectedFile = filePath
        btnAnalyze.IsEnabled = False
        Mouse.OverrideCursor = Cursors.Wait

        ' Old results are cleared before the await, so a grid or counter from the previous file is
        ' never shown next to the new file name.
        _report = Nothing
        _visibleItems.Clear()
        ResetDetail()
        txtAllCount.Text = "–"
        txtRelevantCount.Text = "–"
        txtCriticalCount.Text = "–"
        txtCoverageLabel.Text = "Prüfung läuft ..."
        txtCoverage.Text = "Datei wird lokal untersucht ..."
        txtCoverage.ToolTip = Nothing
        txtFileName.Text = Path.GetFileName(filePath)
        txtFilePath.Text = filePath
        txtEmptyState.Text = "Metadaten werden gelesen ..."
        txtEmptyState.Visibility = Visibility.Visible

        Try
            Dim report = Await InspectOnStaThreadAsync(filePath)
            _report = report

            txtAllCount.Text = report.Items.Count.ToString()
            txtRelevantCount.Text = report.Items.AsEnumerable().Count(Function(x) x.Severity > 0).ToString()
            ' Relevant counts any severity above 0; critical counts only Sensitive entries, so a
            ' report with three items at severities 0, 1 and Sensitive shows 3, 2 and 1.
            txtCriticalCount.Text = report.Items.AsEnumerable().Count(Function(x) x.Severity = MetadataRiskLevel.Sensitive).ToString()
            ' An ordinal prefix check on the coverage description picks the short label.
            txtCoverageLabel.Text = If(report.CoverageDescription.StartsWith("Teilweise", StringComparison.Ordinal),
                "Teilweise geprüft",
                "Nicht vollständig")
            ' The first warning, if any, takes the visible line; the tooltip holds the description
            ' followed by every warning, one per line.
            txtCoverage.Text = If(report.Warnings.Count > 0, report.Warnings(0), report.CoverageDescription)
            txtCoverage.ToolTip = report.CoverageDescription &
                If(report.Warnings.Count > 0, Environment.NewLine & String.Join(Environment.NewLine, report.Warnings), "")

            RefreshItems()
        Catch ex As Exception
            ' Leaving _report as Nothing makes a later checkbox toggle show the choose-a-file
            ' message and not stale items.
            _report = Nothing
            txtCoverageLabel.Text = "Prüfung fehlgeschlagen"
            txtCoverage.Text = "Die Datei konnte nicht untersucht werden."
            txtEmptyState.Text = "Für diese Datei konnte keine Analyse abgeschlossen werden."
            txtEmptyState.Visibility = Visibility.Visible
            HeimdallDialogService.ShowWarning(
                "Metadatenanalyse fehlgeschlagen",
                "Die ausgewählte Datei konnte nicht gelesen werden: " & ex.Message,
                Nothing)
        Finally
            _isChecking = False
            ' The button is enabled again whenever a path was set, even after a failure, so the
            ' same file can be retried.
            btnAnalyze.IsEnabled = Not String.IsNullOrWhiteSpace(_selectedFile)
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class
