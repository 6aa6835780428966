''' <summary>
''' Shared application log. Add stamps each message with the local time and raises LogAdded with
''' the stamped text ("HH:mm:ss | message"). The event can fire from any thread; listeners marshal
''' to their own dispatcher.
''' </summary>
Public NotInheritable Class LogService
    Public Shared Event LogAdded(message As String)

    Private Sub New()
    End Sub

    Public Shared Sub Add(message As String)
        RaiseEvent LogAdded(DateTime.Now.ToString("HH:mm:ss") & " | " & If(message, String.Empty))
    End Sub
End Class
