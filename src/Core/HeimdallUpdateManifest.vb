' Plain data holder describing an available update: version, download location, notes, hash,
' publish time and a mandatory flag.
Namespace Core
Public Class HeimdallUpdateManifest
    Public Property Version As String
    Public Property DownloadUrl As String
    Public Property ReleaseNotes As String
    Public Property Mandatory As Boolean
    Public Property Sha256 As String
    Public Property PublishedUtc As String
End Class
End Namespace
