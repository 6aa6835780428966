Namespace Help
Partial Public Class HelpSliderView

    ''' <summary>
    ''' Width of the drawer, set from a view's XAML (DeviceLoginView uses 300); the drawer's own
    ''' default is 340.
    ''' </summary>
    Public Property SliderWidth As Double
        Get
            Return Drawer.Width
        End Get
        Set(value As Double)
            Drawer.Width = value
        End Set
    End Property

End Class
End Namespace
