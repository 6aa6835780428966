''' <summary>
''' Collects metadata findings for one inspected file: AddItem cleans each value, drops empty ones
''' and exact repeats, then appends a MetadataInspectionItem whose label and color come from its
''' risk level, while Warnings and CoverageDescription are left for callers to fill.
''' </summary>
Public NotInheritable Class MetadataInspectionReport
    Public Property FilePath As String
    Public Property CoverageDescription As String = "Eingeschränkt"
    Public ReadOnly Property Items As New List(Of MetadataInspectionItem)
    Public ReadOnly Property Warnings As New List(Of String)

    Public Sub AddItem(category As String, name As String, value As String, level As MetadataRiskLevel, explanation As String, origin As String)
        Dim cleanCategory As String = category
        Dim cleanName As String = name
        Dim cleanOrigin As String = origin

        ' Null, empty or whitespace-only values are skipped silently, so callers can pass raw
        ' extracted text without filtering it first.
        If String.IsNullOrWhiteSpace(value) Then
            Exit Sub
        End If

        ' Null characters become spaces before trimming, so a value made only of null characters
        ' ends up empty and is dropped by the next check.
        Dim cleanValue As String = value.Replace(vbNullChar, " ").Trim()
        If cleanValue.Length = 0 Then
            Exit Sub
        End If

        ' For example, a 3000-character value keeps its first 2048 characters plus the suffix, so
        ' a stored Value can be slightly longer than 2048.
        If cleanValue.Length > 2048 Then
            cleanValue = cleanValue.Substring(0, 2048) & " … [gekürzt]"
        End If

        ' Repeats are matched on the cleaned value with case-sensitive ordinal comparison,
        ' ignoring Severity and Explanation, so the first item added wins; each call scans the
        ' whole list.
        If Items.Any(Function(x) String.Equals(x.Category, cleanCategory, StringComparison.Ordinal) _
                              AndAlso String.Equals(x.Name, cleanName, StringComparison.Ordinal) _
                              AndAlso String.Equals(x.Value, cleanValue, StringComparison.Ordinal) _
                              AndAlso String.Equals(x.Origin, cleanOrigin, StringComparison.Ordinal)) Then
            Exit Sub
        End If

        Items.Add(New MetadataInspectionItem With {
            .Category = cleanCategory,
            .Name = cleanName,
            .Value = cleanValue,
            .Severity = level,
            .Explanation = explanation,
            .Origin = cleanOrigin
        })
    End Sub
End Class

Public NotInheritable Class MetadataInspectionItem
    Public Property Category As String
    Public Property Name As String
    Public Property Value As String
    Public Property Explanation As String
    Public Property Origin As String
    Public Property Severity As MetadataRiskLevel

    ''' <summary>
    ''' Any Severity other than the three named cases falls through to the technical label.
    ''' </summary>
    Public ReadOnly Property SeverityLabel As String
        Get
            Dim label As String
            Select Case Severity
                Case MetadataRiskLevel.Sensitive
                    label = "Sehr sensibel"
                Case MetadataRiskLevel.PrivateData
                    label = "Persönlich"
                Case MetadataRiskLevel.Notice
                    label = "Hinweis"
                Case Else
                    label = "Technisch"
            End Select
            Return label
        End Get
    End Property

    ''' <summary>
    ''' Uses the same case order as SeverityLabel, so each label always pairs with the same color.
    ''' </summary>
    Public ReadOnly Property SeverityColor As String
        Get
            Dim color As String
            Select Case Severity
                Case MetadataRiskLevel.Sensitive
                    color = "#FB7777"
                Case MetadataRiskLevel.PrivateData
                    color = "#F5B95E"
                Case MetadataRiskLevel.Notice
                    color = "#D7D596"
                Case Else
                    color = "#9CB0C5"
            End Select
            Return color
        End Get
    End Property
End Class
