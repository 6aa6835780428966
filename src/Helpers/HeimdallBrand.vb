Namespace Helpers
''' <summary>
''' Brand texts shown next to the product name in the views.
''' </summary>
Public NotInheritable Class HeimdallBrand

    ''' <summary>
    ''' The registered trade mark sign, set after "Heimdall" in a separate Run.
    ''' </summary>
    Public Const RegisteredMarkupText As String = "®"

    Private Sub New()
    End Sub
End Class
End Namespace
