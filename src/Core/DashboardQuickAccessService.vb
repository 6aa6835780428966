' Keeps the dashboard's quick-access catalogue and the user's chosen favorites. A fixed in-memory
' list of action definitions is the only source of valid ids. Favorites are read from and written
' to a small JSON file under the roaming application-data folder. Reading and saving pass ids
' through the same cleanup: drop blanks, map a legacy id, keep only known ids, remove
' case-insensitive duplicates and cap at the maximum. That way the dashboard only ever sees valid
' ids, even if the file was edited by hand. Reading never throws and falls back to a default set,
' while saving lets I/O errors reach the caller.
Imports System.IO
Imports System.Text.Json

Namespace Core
''' <summary>
''' One quick-access entry. ActionId is the key stored in favorites and is matched
''' case-insensitively, while Title and Category are display text.
''' </summary>
Public Class DashboardQuickAccessDefinition
    Public Property ActionId As String
    Public Property Title As String
    Public Property Category As String
End Class

''' <summary>
''' Shape of the JSON file, where the property name becomes the JSON key. The list starts non-null,
''' so a freshly built state serializes as an empty array.
''' </summary>
Friend Class DashboardQuickAccessState
    Public Property FavoriteIds As List(Of String) = New List(Of String)()
End Class

Public NotInheritable Class DashboardQuickAccessService
    ''' <summary>
    ''' Upper bound on stored and returned favorites. It is applied after filtering, so up to six
    ''' valid ids survive even if invalid ones come first.
    ''' </summary>
    Public Const MaximumFavorites As Integer = 6

    ''' <summary>
    ''' Resolved once per process from the roaming application-data folder; the folder is created
    ''' only when saving.
    ''' </summary>
    Private Shared ReadOnly StateFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Heimdall", "dashboard-quickaccess.json")
    ''' <summary>
    ''' Built once and never handed out directly. GetDefinitions copies its entries, and the
    ''' favorite filters read only the ActionIds.
    ''' </summary>
    Private Shared ReadOnly Definitions As List(Of DashboardQuickAccessDefinition) = BuildDefinitions()
    ''' <summary>
    ''' Fallback favorites, each present in the definitions list. They are returned unfiltered
    ''' whenever the file is missing, unreadable or lacks a list.
    ''' </summary>
    Private Shared ReadOnly DefaultFavoriteIds As String() = {"encrypt-file", "decrypt-file", "password-manager", "password-create"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Catalogue order here is the order GetDefinitions returns. Adding an entry here is what makes
    ''' its ActionId storable as a favorite.
    ''' </summary>
    Private Shared Function BuildDefinitions() As List(Of DashboardQuickAccessDefinition)
        Return New List(Of DashboardQuickAccessDefinition) From {
            New DashboardQuickAccessDefinition With {.ActionId = "encrypt-file", .Title = "Daten verschlüsseln", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "decrypt-file", .Title = "Daten entschlüsseln", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "archive", .Title = "Archive verarbeiten", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "browse-files", .Title = "Dateien durchsuchen", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "file-information", .Title = "Dateiinformationen", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "rewrap-file", .Title = "Datei-Schlüssel ändern", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "rewrap-archive", .Title = "Archiv-Schlüssel ändern", .Category = "Verschlüsselung"},
            New DashboardQuickAccessDefinition With {.ActionId = "password-create", .Title = "Passwort erstellen", .Category = "Passwort-Werkzeuge"},
            New DashboardQuickAccessDefinition With {.ActionId = "password-manager", .Title = "Passwort-Manager", .Category = "Passwort-Werkzeuge"},
            New DashboardQuickAccessDefinition With {.ActionId = "password-analysis", .Title = "Passwortanalyse", .Category = "Passwort-Werkzeuge"},
            New DashboardQuickAccessDefinition With {.ActionId = "notes", .Title = "Notizen", .Category = "Utils"},
            New DashboardQuickAccessDefinition With {.ActionId = "urls", .Title = "URL-Speicher", .Category = "Utils"},
            New DashboardQuickAccessDefinition With {.ActionId = "text-encryption", .Title = "Text verschlüsseln", .Category = "Utils"},
            New DashboardQuickAccessDefinition With {.ActionId = "usb-key", .Title = "USB-Anmeldung", .Category = "Zugriff & Identität"},
            New DashboardQuickAccessDefinition With {.ActionId = "device-key", .Title = "Geräte-Login", .Category = "Zugriff & Identität"},
            New DashboardQuickAccessDefinition With {.ActionId = "profiles", .Title = "Profile verwalten", .Category = "Zugriff & Identität"},
            New DashboardQuickAccessDefinition With {.ActionId = "profile-password", .Title = "Profil-Passwort ändern", .Category = "Zugriff & Identität"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-storage", .Title = "Speicherorte", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-security", .Title = "Sicherheit", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-password-manager", .Title = "Passwortmanager", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-notes", .Title = "Notizen", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-urls", .Title = "URLs & Links", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-quickkeys", .Title = "QuickKeys", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-quickcrypt", .Title = "QuickCrypt", .Category = "Einstellungen"},
            New DashboardQuickAccessDefinition With {.ActionId = "settings-heimdall", .Title = "Heimdall", .Category = "Einstellungen"}
        }
    End Function

    ''' <summary>
    ''' Returns fresh copies, so a caller editing a Title or ActionId cannot change the shared
    ''' catalogue or the set of known ids.
    ''' </summary>
    Public Shared Function GetDefinitions() As List(Of DashboardQuickAccessDefinition)
        Return Definitions.
            Select(Function(d) New DashboardQuickAccessDefinition With {.ActionId = d.ActionId, .Title = d.Title, .Category = d.Category}).
            ToList()
    End Function

    ''' <summary>
    ''' Maps the retired id usb-manage, in any casing, to usb-key before the known-id check, so old
    ''' files keep that favorite; other ids pass through unchanged.
    ''' </summary>
    Private Shared Function NormalizeLegacyActionId(actionId As String) As String
        If String.Equals(actionId, "usb-manage", StringComparison.OrdinalIgnoreCase) Then Return "usb-key"
        Return actionId
    End Function

    ''' <summary>
    ''' The result keeps the casing stored in the file, and the first occurrence wins. Example:
    ''' stored ["usb-manage", " ", "USB-KEY", "notes", "unknown"] drops the blank, turns usb-manage
    ''' into usb-key and drops unknown. The case-insensitive Distinct then removes USB-KEY, giving
    ''' ["usb-key", "notes"].
    ''' </summary>
    Public Shared Function GetFavoriteIds() As List(Of String)
        Try
            If Not File.Exists(StateFilePath) Then
                Return DefaultFavoriteIds.ToList()
            End If

            Dim json As String = File.ReadAllText(StateFilePath)
            Dim state As DashboardQuickAccessState = JsonSerializer.Deserialize(Of DashboardQuickAccessState)(json)
            ' A file with an empty array passes this check and yields an empty list. A missing or
            ' null FavoriteIds yields the defaults instead.
            If state Is Nothing OrElse state.FavoriteIds Is Nothing Then
                Return DefaultFavoriteIds.ToList()
            End If

            ' Case-insensitive, so ids that differ from the catalogue only in casing still count
            ' as known.
            Dim knownIds As New HashSet(Of String)(Definitions.Select(Function(d) d.ActionId), StringComparer.OrdinalIgnoreCase)

            Return state.FavoriteIds.
                Where(Function(id) Not String.IsNullOrWhiteSpace(id)).
                Select(AddressOf NormalizeLegacyActionId).
                Where(Function(id) knownIds.Contains(id)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                Take(MaximumFavorites).
                ToList()
        Catch
            ' Any failure, including malformed JSON or a locked file, is swallowed and treated
            ' like a missing file.
            Return DefaultFavoriteIds.ToList()
        End Try
    End Function

    ''' <summary>
    ''' Applies the same cleanup as GetFavoriteIds, but with Distinct before the known-id filter,
    ''' which yields the same ids in the same order. A null argument saves an empty list. Exceptions
    ''' from creating the folder or writing the file are not caught.
    ''' </summary>
    Public Shared Sub SaveFavoriteIds(favoriteIds As IEnumerable(Of String))
        Dim normalizedIds As List(Of String) = If(favoriteIds, Enumerable.Empty(Of String)()).
            Where(Function(id) Not String.IsNullOrWhiteSpace(id)).
            Select(AddressOf NormalizeLegacyActionId).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        Dim knownIds As New HashSet(Of String)(Definitions.Select(Function(d) d.ActionId), StringComparer.OrdinalIgnoreCase)
        normalizedIds = normalizedIds.Where(Function(id) knownIds.Contains(id)).Take(MaximumFavorites).ToList()

        ' The folder may not exist on the first save, and WriteAllText does not create it.
        Dim directoryPath As String = Path.GetDirectoryName(StateFilePath)
        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Dim state As New DashboardQuickAccessState With {.FavoriteIds = normalizedIds}
        Dim options As New JsonSerializerOptions With {.WriteIndented = True}
        ' Overwrites the whole file on each save. Indentation only affects readability, not how
        ' GetFavoriteIds parses the file.
        File.WriteAllText(StateFilePath, JsonSerializer.Serialize(state, options))
    End Sub
End Class
End Namespace
