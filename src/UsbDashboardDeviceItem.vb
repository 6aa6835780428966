' Builds one dashboard card model from either a USB key probe or a local device key probe, copying
' the probe's flags and texts and deriving colour states and short status texts from them. Both
' constructors share the key-state and compact-key-text helpers and differ in their hardware
' helpers, title fallback and subtitle. The colour states are plain strings ("Security", "Ready",
' "Attention", "Neutral") read by the view. Neither constructor sets LoginCommand, so it has to be
' assigned after construction for the login button to do anything.
Imports System.Windows.Input
Imports WPFLernenUI.Heimdall.Core

''' <summary>
''' Darstellungsmodell für einen USB-Key im lokalen Nutzer-Dashboard.
''' </summary>
Public Class UsbDashboardDeviceItem

    ''' <summary>
    ''' Initialisiert einen USB-Key-Eintrag aus einem Core-Probe-Ergebnis.
    ''' </summary>
    Public Sub New(probe As UsbKeyProbeResult)

        ' Null is rejected here, and the private helpers are called only from the two constructors
        ' after this check, so their own null branches are never reached.
        If probe Is Nothing Then
            Throw New ArgumentNullException(NameOf(probe))
        End If

        ' The type text and button text are fixed for the USB kind; the device constructor sets
        ' the matching "LOKAL" values.
        IsDeviceLogin = False
        TypeText = "USB"
        LoginButtonText = "Mit USB-Key anmelden"
        KeyFilePath = probe.UsbKeyFilePath
        DriveRoot = probe.DriveRoot
        KeyId = probe.KeyId
        Label = probe.Label
        ProfileName = probe.ProfileName
        StatusText = probe.StatusText
        HardwareStatusText = probe.HardwareStatusText
        KeepAliveStatusText = probe.KeepAliveStatusText
        CanLogin = probe.CanLogin
        HardwareBindingFailed = probe.HardwareBindingFailed
        HasSecurityWarning = probe.HardwareSecurityWarning
        IsLinkedToProfile = probe.IsLinkedToProfile
        IsKeyFileValid = probe.IsKeyFileValid
        ' The overall state puts a hardware security warning ahead of everything else, so a key
        ' that can log in but carries a warning is still shown as Security, while the key row
        ' computed next ignores the warning and may show Ready.
        OverallVisualState = DetermineOverallVisualState(probe.CanLogin,
                                                         probe.IsKeyFileValid,
                                                         probe.IsLinkedToProfile,
                                                         probe.HardwareSecurityWarning,
                                                         probe.StatusText)
        KeyVisualState = DetermineKeyVisualState(probe.CanLogin,
                                                 probe.IsKeyFileValid,
                                                 probe.IsLinkedToProfile,
                                                 probe.StatusText)
        ' USB hardware state uses its own helper because it also consults HardwareBindingRequired,
        ' which the device variant does not.
        HardwareVisualState = DetermineUsbHardwareVisualState(probe)
        ' The compact key text is built from the raw probe status, not from the visual states
        ' above, so the text and the colour are decided independently.
        KeyCompactText = BuildCompactKeyText(probe.StatusText,
                                             probe.CanLogin,
                                             probe.IsKeyFileValid,
                                             probe.IsLinkedToProfile)
        HardwareCompactText = BuildCompactUsbHardwareText(probe)

        ' A null, empty or whitespace-only label falls back to a generic title; otherwise the
        ' label is shown unchanged, without trimming.
        If String.IsNullOrWhiteSpace(Label) Then
            Title = "Heimdall USB-Key"
        Else
            Title = Label
        End If

        ' A whitespace-only drive root counts as unknown, just like null or empty.
        Subtitle = If(String.IsNullOrWhiteSpace(DriveRoot),
                      "USB-Laufwerk unbekannt",
                      "Laufwerk: " & DriveRoot)

        ' The same profile fallback is used in both constructors, so an unlinked key and a missing
        ' profile name look identical in the UI.
        If String.IsNullOrWhiteSpace(ProfileName) Then
            ProfileText = "Profil: nicht zugeordnet"
        Else
            ProfileText = "Profil: " & ProfileName
        End If

    End Sub

    ''' <summary>
    ''' Initialisiert einen lokalen Geräte-Login-Eintrag aus einem Core-Probe-Ergebnis.
    ''' </summary>
    Public Sub New(probe As DeviceKeyProbeResult)

        If probe Is Nothing Then
            Throw New ArgumentNullException(NameOf(probe))
        End If

        IsDeviceLogin = True
        TypeText = "LOKAL"
        LoginButtonText = "Mit Geräte-Login anmelden"
        KeyFilePath = probe.DeviceKeyFilePath
        ' Device logins have no drive, so DriveRoot is set to an empty string rather than left as
        ' Nothing.
        DriveRoot = String.Empty
        KeyId = probe.KeyId
        Label = probe.Label
        ProfileName = probe.ProfileName
        StatusText = probe.StatusText
        HardwareStatusText = probe.HardwareStatusText
        KeepAliveStatusText = probe.KeepAliveStatusText
        CanLogin = probe.CanLogin
        HardwareBindingFailed = probe.HardwareBindingFailed
        HasSecurityWarning = probe.HardwareSecurityWarning
        IsLinkedToProfile = probe.IsLinkedToProfile
        IsKeyFileValid = probe.IsKeyFileValid
        OverallVisualState = DetermineOverallVisualState(probe.CanLogin,
                                                         probe.IsKeyFileValid,
                                                         probe.IsLinkedToProfile,
                                                         probe.HardwareSecurityWarning,
                                                         probe.StatusText)
        KeyVisualState = DetermineKeyVisualState(probe.CanLogin,
                                                 probe.IsKeyFileValid,
                                                 probe.IsLinkedToProfile,
                                                 probe.StatusText)
        ' The device hardware state skips the binding-required check, so any loginable device key
        ' without a warning or binding failure becomes Ready.
        HardwareVisualState = DetermineDeviceHardwareVisualState(probe)
        KeyCompactText = BuildCompactKeyText(probe.StatusText,
                                             probe.CanLogin,
                                             probe.IsKeyFileValid,
                                             probe.IsLinkedToProfile)
        HardwareCompactText = BuildCompactDeviceHardwareText(probe)

        If String.IsNullOrWhiteSpace(Label) Then
            Title = "Geräte-Login"
        Else
            Title = Label
        End If

        ' The subtitle is fixed because a device key always belongs to the current computer.
        Subtitle = "Dieser Rechner"

        If String.IsNullOrWhiteSpace(ProfileName) Then
            ProfileText = "Profil: nicht zugeordnet"
        Else
            ProfileText = "Profil: " & ProfileName
        End If

    End Sub

    ''' <summary>
    ''' Bestimmt den farblichen Gesamtzustand der Gerätekarte.
    ''' </summary>
    Private Shared Function DetermineOverallVisualState(loginAllowed As Boolean,
                                        keyFileValid As Boolean,
                                        linkedToProfile As Boolean,
                                        securityWarning As Boolean,
                                        status As String) As String

        ' The order of checks sets priority: warning, then login, then a valid key file. Example:
        ' warning False, login False, key file valid True gives Neutral when not linked and
        ' Attention when linked to a profile.
        If securityWarning Then
            Return "Security"
        ElseIf loginAllowed Then
            Return "Ready"
        ElseIf keyFileValid Then
            Return If(linkedToProfile, "Attention", "Neutral")
        ElseIf Not String.IsNullOrWhiteSpace(status) AndAlso
               Not status.StartsWith("Nicht geprüft", StringComparison.OrdinalIgnoreCase) Then
            ' Reached only for an invalid key file: any non-blank status that does not start with
            ' "Nicht geprüft" (case-insensitive) is Attention, while a blank or not-checked status
            ' stays Neutral.
            Return "Attention"
        Else
            Return "Neutral"
        End If

    End Function

    ''' <summary>
    ''' Bestimmt den farblichen Zustand der Schlüssel- oder Geräteschlüsselzeile.
    ''' </summary>
    Private Shared Function DetermineKeyVisualState(loginAllowed As Boolean,
                                                    keyFileValid As Boolean,
                                                    linkedToProfile As Boolean,
                                                    status As String) As String

        ' This follows the same chain as the overall state but without the security-warning step,
        ' so the key row can be Ready while the card as a whole is Security.
        If loginAllowed Then
            Return "Ready"
        ElseIf keyFileValid Then
            Return If(linkedToProfile, "Attention", "Neutral")
        ElseIf Not String.IsNullOrWhiteSpace(status) AndAlso
               Not status.StartsWith("Nicht geprüft", StringComparison.OrdinalIgnoreCase) Then
            Return "Attention"
        Else
            Return "Neutral"
        End If

    End Function

    ''' <summary>
    ''' Bestimmt den farblichen Zustand der USB-Hardwarezeile.
    ''' </summary>
    Private Shared Function DetermineUsbHardwareVisualState(probe As UsbKeyProbeResult) As String

        ' RequiresPin is checked before the warning and failure flags, so a key waiting for PIN
        ' entry stays Neutral even if those flags are set.
        If probe Is Nothing Then
            Return "Neutral"
        ElseIf probe.RequiresPin Then
            Return "Neutral"
        ElseIf probe.HardwareSecurityWarning Then
            Return "Security"
        ElseIf probe.HardwareBindingFailed Then
            Return "Attention"
        ElseIf probe.CanLogin AndAlso probe.HardwareBindingRequired Then
            ' Ready needs both login and a required binding; a loginable key without binding falls
            ' to Neutral, matching the "Keine Hardwarebindung" compact text.
            Return "Ready"
        Else
            Return "Neutral"
        End If

    End Function

    ''' <summary>
    ''' Bestimmt den farblichen Zustand der Geräteschlüssel-Hardwarezeile.
    ''' </summary>
    Private Shared Function DetermineDeviceHardwareVisualState(probe As DeviceKeyProbeResult) As String

        If probe Is Nothing Then
            Return "Neutral"
        ElseIf probe.RequiresPin Then
            Return "Neutral"
        ElseIf probe.HardwareSecurityWarning Then
            Return "Security"
        ElseIf probe.HardwareBindingFailed Then
            Return "Attention"
        ElseIf probe.CanLogin Then
            ' Unlike the USB variant, login alone is enough for Ready here.
            Return "Ready"
        Else
            Return "Neutral"
        End If

    End Function

    ''' <summary>
    ''' Maps the core status to a short fixed phrase for the card. Checks run in order and the first
    ''' match wins, so for a valid, linked, non-loginable key with status "abgelaufen und
    ''' widerrufen" the result is "Schlüssel abgelaufen".
    ''' </summary>
    Private Shared Function BuildCompactKeyText(status As String,
                                                loginAllowed As Boolean,
                                                keyFileValid As Boolean,
                                                linkedToProfile As Boolean) As String

        ' A status mentioning PIN is returned verbatim and takes precedence even over a successful
        ' login.
        If ContainsStatus(status, "PIN") Then Return status
        If loginAllowed Then Return "Schlüssel gültig"

        ' Null becomes empty here; ContainsStatus already treats blank input as no match, so every
        ' later search simply fails for a missing status.
        Dim text = If(status, String.Empty)

        If Not keyFileValid Then
            ' For an invalid key file, only "not found" or "no heimdall" wording is distinguished;
            ' every other status becomes "Schlüssel ungültig".
            If ContainsStatus(text, "nicht gefunden") OrElse ContainsStatus(text, "keine heimdall") Then
                Return "Schlüssel nicht gefunden"
            End If

            Return "Schlüssel ungültig"
        End If

        ' Profile linkage is checked before the status keywords, so an unlinked key never shows
        ' expiry or revocation text.
        If Not linkedToProfile Then Return "Nicht mit Profil verknüpft"
        If ContainsStatus(text, "inaktivität") Then Return "Inaktivitätssperre aktiv"
        If ContainsStatus(text, "abgelaufen") Then Return "Schlüssel abgelaufen"
        If ContainsStatus(text, "widerrufen") Then Return "Schlüssel widerrufen"
        If ContainsStatus(text, "deaktiviert") Then Return "Schlüssel deaktiviert"
        If ContainsStatus(text, "noch nicht gültig") Then Return "Noch nicht gültig"
        If ContainsStatus(text, "zeitprüfung") Then Return "Zeitprüfung erforderlich"
        If ContainsStatus(text, "noch nie erfolgreich verwendet") Then Return "Noch nicht aktiviert"

        ' Fallback for a valid, linked key whose status matches none of the keywords above.
        Return "Login nicht verfügbar"
    End Function

    ''' <summary>
    ''' Mirrors the order of DetermineUsbHardwareVisualState. A key without a required binding
    ''' reports "Keine Hardwarebindung" before login is checked, and a key that needs binding but
    ''' cannot log in falls through to "Hardware nicht geprüft".
    ''' </summary>
    Private Shared Function BuildCompactUsbHardwareText(probe As UsbKeyProbeResult) As String

        If probe Is Nothing Then Return "Hardware nicht geprüft"
        If probe.RequiresPin Then Return "Prüfung bei PIN-Anmeldung"
        If probe.HardwareSecurityWarning Then Return "Hardwareabweichung erkannt"
        If probe.HardwareBindingFailed Then Return "Bindung nicht prüfbar"
        If Not probe.HardwareBindingRequired Then Return "Keine Hardwarebindung"
        If probe.CanLogin Then Return "Hardware bestätigt"

        Return "Hardware nicht geprüft"
    End Function

    ''' <summary>
    ''' Device counterpart without the binding-required step: only a loginable key reaches "Rechner
    ''' bestätigt", and every other unflagged case reads "Rechner nicht geprüft".
    ''' </summary>
    Private Shared Function BuildCompactDeviceHardwareText(probe As DeviceKeyProbeResult) As String

        If probe Is Nothing Then Return "Rechner nicht geprüft"
        If probe.RequiresPin Then Return "Prüfung bei PIN-Anmeldung"
        If probe.HardwareSecurityWarning Then Return "Rechnerabweichung erkannt"
        If probe.HardwareBindingFailed Then Return "Bindung nicht prüfbar"
        If probe.CanLogin Then Return "Rechner bestätigt"

        Return "Rechner nicht geprüft"
    End Function

    Private Shared Function ContainsStatus(value As String, fragment As String) As Boolean
        ' Blank input on either side counts as no match, so a null status can never select a
        ' branch.
        If String.IsNullOrWhiteSpace(value) OrElse String.IsNullOrWhiteSpace(fragment) Then
            Return False
        End If

        ' The ordinal, case-insensitive substring search lets "PIN" also match inside longer words
        ' and lets lower-case fragments match capitalised status text.
        Return value.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0
    End Function


    ''' <summary>
    ''' Titel des Gerätes oder Schlüssels.
    ''' </summary>
    Public Property Title As String

    ''' <summary>
    ''' Untertitel für Laufwerk oder Rechner.
    ''' </summary>
    Public Property Subtitle As String

    ''' <summary>
    ''' Profilzuordnung als UI-Text.
    ''' </summary>
    Public Property ProfileText As String

    ''' <summary>
    ''' Pfad zur lokal erkannten Schlüsseldatei.
    ''' </summary>
    Public Property KeyFilePath As String

    ''' <summary>
    ''' Laufwerkswurzel, falls sich die Schlüsseldatei auf einem USB-Laufwerk befindet.
    ''' </summary>
    Public Property DriveRoot As String

    ''' <summary>
    ''' Schlüssel-ID.
    ''' </summary>
    Public Property KeyId As String

    ''' <summary>
    ''' Anzeigebezeichnung des Schlüssels.
    ''' </summary>
    Public Property Label As String

    ''' <summary>
    ''' Zugeordnetes Profil, sofern bekannt.
    ''' </summary>
    Public Property ProfileName As String

    ''' <summary>
    ''' Fachlicher Status aus der Core-Prüfung.
    ''' </summary>
    Public Property StatusText As String

    ''' <summary>
    ''' Hardware-Status aus der Core-Prüfung.
    ''' </summary>
    Public Property HardwareStatusText As String

    ''' <summary>
    ''' Inaktivitäts-/KeepAlive-Hinweis aus der Core-Prüfung.
    ''' </summary>
    Public Property KeepAliveStatusText As String

    ''' <summary>
    ''' Kompakter fachlicher Schlüssel-Status für die Normal-Card.
    ''' </summary>
    Public Property KeyCompactText As String

    ''' <summary>
    ''' Kompakter Hardware-Status für die Normal-Card.
    ''' </summary>
    Public Property HardwareCompactText As String

    ''' <summary>
    ''' Gesamtzustand für Farbe, Icon und Priorisierung der Karte.
    ''' </summary>
    Public Property OverallVisualState As String

    ''' <summary>
    ''' Farblicher Schlüssel-Zustand, falls sich Hardware-Warnung und Schlüsselstatus unterscheiden.
    ''' </summary>
    Public Property KeyVisualState As String

    ''' <summary>
    ''' Farblicher Hardware-Zustand, falls sich Hardware-Warnung und Schlüsselstatus unterscheiden.
    ''' </summary>
    Public Property HardwareVisualState As String

    ''' <summary>
    ''' Kennzeichnet, ob der Schlüssel anmeldefähig ist.
    ''' </summary>
    Public Property CanLogin As Boolean

    ''' <summary>
    ''' Kennzeichnet, ob eine Hardwarebindungsprüfung unmöglich war.
    ''' </summary>
    Public Property HardwareBindingFailed As Boolean

    ''' <summary>
    ''' Kennzeichnet eine Hardware-Warnung aus dem Core-Probe-Ergebnis.
    ''' </summary>
    Public Property HasSecurityWarning As Boolean

    ''' <summary>
    ''' Kennzeichnet eine erfolgreiche Profilzuordnung.
    ''' </summary>
    Public Property IsLinkedToProfile As Boolean

    ''' <summary>
    ''' Kennzeichnet, dass die Schlüsseldatei fachlich gültig geprüft wurde.
    ''' </summary>
    Public Property IsKeyFileValid As Boolean

    ''' <summary>
    ''' Kennzeichnet lokale Windows-Geräte-Logins.
    ''' </summary>
    Public Property IsDeviceLogin As Boolean

    ''' <summary>
    ''' Kurzbezeichnung für das Touch-UI, z. B. USB oder LOKAL.
    ''' </summary>
    Public Property TypeText As String

    ''' <summary>
    ''' Text für den Primäraktions-Button.
    ''' </summary>
    Public Property LoginButtonText As String

    ''' <summary>
    ''' Command für den Anmeldevorgang.
    ''' </summary>
    Public Property LoginCommand As ICommand

End Class
