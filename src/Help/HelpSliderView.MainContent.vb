Namespace Help
Partial Public Class HelpSliderView

    ''' <summary>
    ''' Name of the host's main content element, set in DecryptView.xaml; the slider stores it only.
    ''' </summary>
    Public Property MainContentTargetName As String

End Class
End Namespace
