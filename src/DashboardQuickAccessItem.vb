''' <summary>
''' Darstellungsmodell für eine aktive Schnellzugriffsfunktion im lokalen Nutzer-Dashboard.
''' </summary>
Public Class DashboardQuickAccessItem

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
    ''' Icon-Glyph für die Darstellung.
    ''' </summary>
    Public Property IconGlyph As String

End Class
