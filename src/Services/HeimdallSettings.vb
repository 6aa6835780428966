' Holds the session timeout in minutes, defaulting to 15.
Namespace Services

    Public NotInheritable Class HeimdallSettings

        Public Property SessionTimeoutMinutes As Integer = 15

    End Class

End Namespace
