' WPF user control whose constructor only loads the layout defined in its XAML markup.
Imports System.Windows.Controls

Namespace Views
    Public Class HelpEncryptionTutorialView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub

    End Class
End Namespace
