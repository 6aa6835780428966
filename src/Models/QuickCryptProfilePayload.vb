Namespace Models

''' <summary>
''' QuickCrypt part of the profile payload (ProfilePayload.QuickCrypt): settings and stored QuickKeys.
''' </summary>
Public Class QuickCryptProfilePayload
    Public Property Settings As New QuickCryptSettingsPayload()
    Public Property Keys As New List(Of QuickCryptKeyPayload)()
End Class
End Namespace
