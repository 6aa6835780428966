''' <summary>
''' One row of TestView's metadata list; the DataGrid builds its columns from these properties.
''' </summary>
Public Class MetadataItem
    Public Property Risk As String
    Public Property Category As String
    Public Property Name As String
    Public Property Value As String
    Public Property Description As String
End Class
