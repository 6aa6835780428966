' Code-behind whose constructor only builds the XAML-defined user control layout.
Imports System.Windows.Controls

Partial Public Class UtilsInfoView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
