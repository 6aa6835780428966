Namespace Models
    ''' <summary>
    ''' Serialized format written to the USB key file.
    ''' Does not contain the main KEK - only the USB secret.
    ''' </summary>
    Public Class HeimdallUsbKeyFile

        ''' <summary>
        ''' Fixed marker and format version written with every key file, so a reader can recognise
        ''' the file type and its layout before using the other fields.
        ''' </summary>
        Public Property Magic As String = "HEIMDALL_USB_KEY"

        Public Property Version As Integer = 1

        Public Property KeyId As String

        Public Property UsbSecretBase64 As String

        Public Property ProfileId As String

        Public Property ProfileName As String

        Public Property Label As String

        Public Property CreatedAtUtc As DateTime = DateTime.UtcNow

    End Class
End Namespace
