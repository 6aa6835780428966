' User control code-behind whose constructor only builds its XAML layout.
Imports WPFLernenUI.Heimdall
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Global.WPFLernenUI
    Partial Public Class DashboardView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub

    End Class
End Namespace
