Imports System.Windows

''' <summary>
''' Hält vorbereitete Anzeigedaten für einen Eintrag im Geräteverwaltungs-Dialog.
''' </summary>
Public Class LocalDeviceLoginListItem

    ''' <summary>
    ''' Pfad zur verschlüsselten Device-Key-Datei.
    ''' </summary>
    Public Property DeviceKeyFilePath As String

    ''' <summary>
    ''' Pfad zur zugehörigen Profil-Datei.
    ''' </summary>
    Public Property ProfilePath As String

    ''' <summary>
    ''' Profil-ID aus der Geräteschlüssel-Datei.
    ''' </summary>
    Public Property ProfileId As String

    ''' <summary>
    ''' Geräteschlüssel-ID.
    ''' </summary>
    Public Property KeyId As String

    ''' <summary>
    ''' Haupttitel der Anzeige.
    ''' </summary>
    Public Property Title As String

    ''' <summary>
    ''' Zusatzinformationen zum Profil.
    ''' </summary>
    Public Property ProfileText As String

    ''' <summary>
    ''' Zusatzinformationen zum Geräteschlüssel.
    ''' </summary>
    Public Property KeyText As String

    ''' <summary>
    ''' Technischer Statustext.
    ''' </summary>
    Public Property StatusText As String

    ''' <summary>
    ''' Darstellungstext für die Stay-logged-in-Fortführung dieses lokalen Anmeldemittels.
    ''' </summary>
    Public Property KeepAliveText As String

    ''' <summary>
    ''' Kurzes Zustandslabel zur farbigen Darstellung im Dialog.
    ''' </summary>
    Public Property StateBadgeText As String

    ''' <summary>
    ''' Kurze Bedien- oder Hinweisinformation.
    ''' </summary>
    Public Property ActionHintText As String

    ''' <summary>
    ''' Beschriftung des Entfernen-Buttons.
    ''' </summary>
    Public Property RemoveButtonText As String

    ''' <summary>
    ''' Sichtbarkeit des Entfernen-Buttons.
    ''' </summary>
    Public Property RemoveButtonVisibility As Visibility

    ''' <summary>
    ''' Gibt an, ob ein Entfernen grundsätzlich möglich ist.
    ''' </summary>
    Public Property CanRemove As Boolean

    ''' <summary>
    ''' Gibt an, ob die Geräteschlüssel-Datei vollständig lesbar und korrekt validiert wurde.
    ''' </summary>
    Public Property IsKeyFileValid As Boolean

    ''' <summary>
    ''' Gibt an, ob die zugehörige Profil-Datei gefunden wurde.
    ''' </summary>
    Public Property IsProfileFileFound As Boolean

    ''' <summary>
    ''' Gibt an, ob das Gerät mit dem geprüften Profil weiterhin verknüpft ist.
    ''' </summary>
    Public Property IsLinkedToProfile As Boolean

    ''' <summary>
    ''' Gibt an, ob die Geräteverknüpfung im Profil fehlt oder inkonsistent ist.
    ''' </summary>
    Public Property IsOrphaned As Boolean

    ''' <summary>
    ''' Gibt an, ob der Eintrag zum aktuell geöffneten Profil gehört.
    ''' </summary>
    Public Property BelongsToCurrentProfile As Boolean

    ''' <summary>
    ''' Gibt bei einer ausdrücklichen Geräteentfernung an, ob auch der aktuelle Profil-Slot
    ''' hinter einem elastischen Pfad aufgelöst werden soll.
    ''' </summary>
    Public Property RemoveProfileSlotToo As Boolean

End Class
