' Holds a device key: key ID, Base64 secret, owning profile and label, with a fixed marker string,
' version 1 and creation time as defaults.
Namespace Models

    Public Class HeimdallDeviceKeyFile

        Public Property Magic() As String = "HEIMDALL_DEVICE_KEY"

        Public Property Version() As Integer = 1

        Public Property KeyId() As String

        Public Property DeviceSecretBase64() As String

        Public Property ProfileId() As String

        Public Property ProfileName() As String

        Public Property Label() As String

        Public Property CreatedAtUtc() As DateTime = DateTime.UtcNow

    End Class

End Namespace
