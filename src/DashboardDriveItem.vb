Imports System.IO
Imports System.Windows

''' <summary>
''' Darstellungsmodell für ein Laufwerk im lokalen Nutzer-Dashboard.
''' </summary>
Public Class DashboardDriveItem

    ''' <summary>
    ''' Initialisiert ein Dashboard-Laufwerksmodell aus einem Laufwerk.
    ''' </summary>
    Public Sub New(drive As DriveInfo, hasValidHeimdallKey As Boolean)

        If drive Is Nothing Then
            Throw New ArgumentNullException(NameOf(drive))
        End If

        ' DriveInfo.TotalSize and AvailableFreeSpace throw an IOException for a drive that is
        ' not ready, so callers must pass only ready drives or catch the exception.
        Dim totalBytes As Long = drive.TotalSize
        Dim freeBytes As Long = drive.AvailableFreeSpace
        ' Free space is the space available to the current user; the clamp keeps the used
        ' value from going negative if it ever exceeds the total.
        Dim usedBytes As Long = Math.Max(0L, totalBytes - freeBytes)

        DriveName = drive.Name.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        VolumeLabel = If(String.IsNullOrWhiteSpace(drive.VolumeLabel), "Ohne Bezeichnung", drive.VolumeLabel.Trim())
        DriveTypeText = GetDriveTypeText(drive.DriveType)
        TotalText = FormatBytes(totalBytes)
        UsedText = FormatBytes(usedBytes)
        FreeText = FormatBytes(freeBytes)
        ' A zero total yields 0 instead of dividing by zero; otherwise e.g. 400 GB used of 500
        ' GB gives 80.
        UsedPercent = If(totalBytes > 0L,
                         Math.Max(0R, Math.Min(100R, CDbl(usedBytes) * 100R / CDbl(totalBytes))),
                         0R)
        UsedPercentText = UsedPercent.ToString("0") & " % belegt"

        ' The 95 check must come before 85 because the ranges overlap; 90 % gives "Attention",
        ' 97 % gives "Security".
        If UsedPercent >= 95R Then
            UsageVisualState = "Security"
        ElseIf UsedPercent >= 85R Then
            UsageVisualState = "Attention"
        Else
            UsageVisualState = "Normal"
        End If

        HeimdallKeyVisibility = If(hasValidHeimdallKey, Visibility.Visible, Visibility.Collapsed)
        ' Free bytes and the key flag are part of the fingerprint, so any write to the drive
        ' or a change of the key marker counts as a change.
        FingerprintPart = $"{DriveName}|{VolumeLabel}|{totalBytes}|{freeBytes}|{hasValidHeimdallKey}"

    End Sub

    ''' <summary>
    ''' Wandelt den .NET-Laufwerkstyp in eine kurze UI-Bezeichnung.
    ''' </summary>
    Private Shared Function GetDriveTypeText(kind As DriveType) As String

        Select Case kind
            Case DriveType.Removable
                Return "USB"
            Case DriveType.Network
                Return "NETZ"
            Case DriveType.Fixed
                Return "LOKAL"
            Case DriveType.Ram
                Return "RAM"
            Case Else
                Return "LAUFWERK"
        End Select

    End Function

    ''' <summary>
    ''' Formatiert Byte-Werte kompakt für die UI.
    ''' </summary>
    Private Shared Function FormatBytes(value As Long) As String

        Dim safeValue As Double = Math.Max(0L, value)

        ' Units are 1024-based despite the TB/GB labels: 1,610,612,736 bytes shows as "1.5
        ' GB", with the decimal separator of the current culture.
        If safeValue >= 1024.0R * 1024.0R * 1024.0R * 1024.0R Then
            Return (safeValue / (1024.0R * 1024.0R * 1024.0R * 1024.0R)).ToString("0.00") & " TB"
        End If

        If safeValue >= 1024.0R * 1024.0R * 1024.0R Then
            Return (safeValue / (1024.0R * 1024.0R * 1024.0R)).ToString("0.0") & " GB"
        End If

        If safeValue >= 1024.0R * 1024.0R Then
            Return (safeValue / (1024.0R * 1024.0R)).ToString("0") & " MB"
        End If

        If safeValue >= 1024.0R Then
            Return (safeValue / 1024.0R).ToString("0") & " KB"
        End If

        Return safeValue.ToString("0") & " B"

    End Function

    ''' <summary>
    ''' Laufwerksname ohne abschließendes Trennzeichen.
    ''' </summary>
    Public Property DriveName As String

    ''' <summary>
    ''' Bezeichnung des Laufwerks.
    ''' </summary>
    Public Property VolumeLabel As String

    ''' <summary>
    ''' Kurze Typangabe für die UI.
    ''' </summary>
    Public Property DriveTypeText As String

    ''' <summary>
    ''' Formatierter Gesamtspeicher.
    ''' </summary>
    Public Property TotalText As String

    ''' <summary>
    ''' Formatierter belegter Speicher.
    ''' </summary>
    Public Property UsedText As String

    ''' <summary>
    ''' Formatierter freier Speicher.
    ''' </summary>
    Public Property FreeText As String

    ''' <summary>
    ''' Belegter Speicher in Prozent.
    ''' </summary>
    Public Property UsedPercent As Double

    ''' <summary>
    ''' Formatierter Prozentwert für optionale Labels.
    ''' </summary>
    Public Property UsedPercentText As String

    ''' <summary>
    ''' Visueller Zustand der Auslastungsanzeige.
    ''' </summary>
    Public Property UsageVisualState As String

    ''' <summary>
    ''' Sichtbarkeit des gruenen Heimdall-Key-Indikators.
    ''' </summary>
    Public Property HeimdallKeyVisibility As Visibility

    ''' <summary>
    ''' Fingerprint-Bestandteil zur Erkennung von Änderungen am Laufwerk.
    ''' </summary>
    Public Property FingerprintPart As String

End Class
