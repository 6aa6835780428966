''' <summary>
''' Bindbare Auswahloption zum Konfigurieren frei wählbarer Schnellzugriffe.
''' </summary>
Public Class DashboardQuickAccessOption
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Only IsSelected raises this event; changes to ActionId, Title or Category after binding
    ''' are not pushed to the UI.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _isSelected As Boolean

    ''' <summary>
    ''' Wiederverwendbare Aktionskennung.
    ''' </summary>
    Public Property ActionId As String

    ''' <summary>
    ''' Bezeichnung der Funktion.
    ''' </summary>
    Public Property Title As String

    ''' <summary>
    ''' Fachliche Zuordnung.
    ''' </summary>
    Public Property Category As String

    ''' <summary>
    ''' Kennzeichnet, ob die Option für die lokale Schnellzugriff-Auswahl markiert ist.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Skipping unchanged values keeps a two-way binding from raising PropertyChanged
            ' again for a value it just wrote.
            If _isSelected = value Then Return
            _isSelected = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsSelected)))
        End Set
    End Property

End Class
