Imports System.Globalization
Imports System.IO
Imports WPFLernenUI.Heimdall.Core

Namespace Services
''' <summary>
''' Checks the SFTP server's host key before the login is sent. The first key seen for a host and
''' port is kept in SftpKnownHosts.txt in the app data folder; a different key for them later is
''' not trusted, and SSH.NET then ends the connection.
''' </summary>
Public NotInheritable Class SftpHostKeyTrust
    Private Shared ReadOnly KnownHostsLock As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Binds the client's HostKeyReceived event by reflection, as the callers reach SSH.NET, and
    ''' returns the client.
    ''' </summary>
    Public Shared Function Attach(client As Object, host As String, port As Integer) As Object
        Dim hostKeyEvent = client.GetType().GetEvent("HostKeyReceived")
        Dim handler As Action(Of Object, Object) = Sub(sender, e) e.CanTrust = IsKnownOrNew(host, port, e.HostKeyName & " " & e.FingerPrintSHA256)
        hostKeyEvent.AddEventHandler(client, [Delegate].CreateDelegate(hostKeyEvent.EventHandlerType, handler.Target, handler.Method))
        Return client
    End Function

    Private Shared Function IsKnownOrNew(host As String, port As Integer, hostKey As String) As Boolean
        Dim hostId As String = host.Trim().ToLowerInvariant() & ":" & port.ToString(CultureInfo.InvariantCulture) & " "
        Dim knownHostsPath As String = Path.Combine(HeimdallPaths.AppDataDirectory, "SftpKnownHosts.txt")

        SyncLock KnownHostsLock
            If File.Exists(knownHostsPath) Then
                Dim known As String = File.ReadLines(knownHostsPath).FirstOrDefault(Function(line) line.StartsWith(hostId, StringComparison.Ordinal))
                If known IsNot Nothing Then Return String.Equals(known, hostId & hostKey, StringComparison.Ordinal)
            End If

            Directory.CreateDirectory(HeimdallPaths.AppDataDirectory)
            File.AppendAllLines(knownHostsPath, {hostId & hostKey})
            Return True
        End SyncLock
    End Function
End Class
End Namespace
