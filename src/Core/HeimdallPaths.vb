' Supplies per-user folder locations under the local, non-roaming application-data folder; each
' property recomputes its path on every access and creates nothing on disk.
Namespace Core
Public NotInheritable Class HeimdallPaths
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property AppDataDirectory As String
        Get
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Heimdall")
        End Get
    End Property

    Public Shared ReadOnly Property ProfilesDirectory As String
        Get
            Return System.IO.Path.Combine(AppDataDirectory, "Profiles")
        End Get
    End Property
End Class
End Namespace
