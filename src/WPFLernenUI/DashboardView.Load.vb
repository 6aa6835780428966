Namespace Global.WPFLernenUI
    ''' <summary>
    ''' Loads DashboardView.xaml. The markup compiler places generated classes below the root
    ''' namespace, so this class outside it loads its markup here.
    ''' </summary>
    Partial Public Class DashboardView

        Private _contentLoaded As Boolean

        Public Sub InitializeComponent()
            If _contentLoaded Then Return
            _contentLoaded = True
            System.Windows.Application.LoadComponent(Me, New System.Uri("/Heimdall;component/WPFLernenUI/DashboardView.xaml", System.UriKind.Relative))
        End Sub

    End Class
End Namespace
