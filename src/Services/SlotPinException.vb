Namespace Services
    ''' <summary>
    ''' Ausnahme, die vom SlotPinService geworfen wird, wenn die PIN-Verwaltung fehlschlägt.
    ''' </summary>
    Public Class SlotPinException
        Inherits Exception

        ''' <summary>
        ''' Carries only a message, with no inner exception.
        ''' </summary>
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
