' Imports password entries from a semicolon-separated CSV export into the local password vault
' file of the logged-in profile, through a modal WPF window. On load the window works out the
' target vault path from the decrypted profile settings. Browse picks a file. Verify parses it
' with the nested reader into in-memory rows and records the file's full path, length and write
' time. Import checks that snapshot again, resolves the vault again, opens or creates the vault,
' appends one item per row and saves. Choosing or re-verifying a file resets the shared row list
' and snapshot, and _isBusy blocks re-entry while work runs; secret byte buffers are zeroed after
' use and when the window closes.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Partial Public Class LegacyVaultUpgradeWindow

    ''' <summary>
    ''' The exact header row, compared by ordinal and in this order. The order also fixes which
    ''' field index maps to which entry property in Read, and the length of 8 is the field count
    ''' every data row must have.
    ''' </summary>
    Private Shared ReadOnly ExpectedHeaders As String() = {
        "Beschreibung",
        "Benutzername",
        "Passwort",
        "PIN",
        "E-Mail",
        "URL",
        "2FA",
        "Notizen"
    }

    ''' <summary>
    ''' Rows from the last successful verification. Import is enabled only while this list is
    ''' non-empty, and ClearCsvEntries zeroes its secrets before emptying it.
    ''' </summary>
    Private _csvEntries As New List(Of CsvImportEntry)()
    ''' <summary>
    ''' These three fields record the verified file as it was after parsing: full path, length and
    ''' last write time in UTC. VerifiedCsvIsUnchanged compares them at import time to catch edits
    ''' made after verification.
    ''' </summary>
    Private _verifiedCsvPath As String = String.Empty
    Private _verifiedCsvLength As Long
    Private _verifiedCsvWriteUtc As Date
    ''' <summary>
    ''' Set only through SetBusy; each click handler returns at once while it is true.
    ''' </summary>
    Private _isBusy As Boolean

    ''' <summary>
    ''' Opens the window modally and blocks until it closes; the owner is optional.
    ''' </summary>
    Public Shared Sub ShowOneTime(ownerWindow As Window)
        Dim upgradeWindow = New LegacyVaultUpgradeWindow()
        If ownerWindow IsNot Nothing Then
            upgradeWindow.Owner = ownerWindow
        End If
        upgradeWindow.ShowDialog()
    End Sub

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf LegacyVaultUpgradeWindow_Loaded
    End Sub

    ''' <summary>
    ''' Resolves the target vault once, to show its path and unlock Browse and Verify. On failure
    ''' all three buttons are disabled and the reason is shown, so nothing can be imported in this
    ''' window.
    ''' </summary>
    Private Sub LegacyVaultUpgradeWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Dim targetPath As String = Nothing
        Dim preferredVaultId As String = Nothing
        Dim failureReason As String = Nothing

        txtProfile.Text = If(SessionManager.CurrentProfile?.UserName, String.Empty)

        If Not TryResolveTargetVault(targetPath, preferredVaultId, failureReason) Then
            txtTargetVault.Text = String.Empty
            btnBrowse.IsEnabled = False
            btnVerify.IsEnabled = False
            btnImport.IsEnabled = False
            SetStatus(failureReason, StatusKind.Error)
            Return
        End If

        txtTargetVault.Text = targetPath
        btnBrowse.IsEnabled = True
        btnVerify.IsEnabled = True
        SetStatus("CSV-Datei auswählen und anschließend prüfen.", StatusKind.Ready)
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        Dim dialog = New OpenFileDialog() With {
            .Title = "Valkyrji-Export für Heimdall auswählen",
            .Filter = "CSV-Datei (*.csv)|*.csv|Alle Dateien (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }

        If Not dialog.ShowDialog(Me) Then Return

        txtCsvPath.Text = dialog.FileName
        ' A newly picked file drops any earlier verification, so Import can never use rows parsed
        ' from a different file.
        ResetVerifiedData()
        SetStatus("CSV-Datei ausgewählt. Datei prüfen, bevor die Daten übernommen werden.", StatusKind.Ready)
    End Sub

    Private Sub btnVerify_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        ' Discarding the previous result first means a failed check leaves no stale rows behind
        ' and Import stays disabled.
        ResetVerifiedData()
        Dim selectedPath = (If(txtCsvPath.Text, String.Empty)).Trim()

        If String.IsNullOrWhiteSpace(selectedPath) Then
            SetStatus("Bitte eine CSV-Datei auswählen.", StatusKind.Error)
            Return
        End If

        If Not File.Exists(selectedPath) Then
            SetStatus("Die ausgewählte CSV-Datei wurde nicht gefunden.", StatusKind.Error)
            Return
        End If

        SetBusy(True)
        SetStatus("CSV-Datei wird geprüft …", StatusKind.Working)

        Try
            ' The reader signals header and row problems with InvalidDataException, whose German
            ' message is shown as-is. File metadata is read only after parsing succeeds, so the
            ' snapshot matches the content that was parsed.
            Dim entries = CsvImportReader.Read(selectedPath)
            Dim fileInfo = New FileInfo(selectedPath)

            _csvEntries = entries
            _verifiedCsvPath = fileInfo.FullName
            _verifiedCsvLength = fileInfo.Length
            _verifiedCsvWriteUtc = fileInfo.LastWriteTimeUtc

            dgPreview.ItemsSource = _csvEntries
            txtEntryCount.Text = _csvEntries.Count.ToString() & " Einträge"
            ' A valid file with a header but no data rows leaves Import disabled.
            btnImport.IsEnabled = _csvEntries.Count > 0

            If _csvEntries.Count = 0 Then
                SetStatus("Die CSV-Datei ist gültig, enthält aber keine Einträge.", StatusKind.Ready)
            Else
                SetStatus(_csvEntries.Count.ToString() & " Einträge wurden erfolgreich gelesen und können übernommen werden.", StatusKind.Success)
            End If
        Catch ex As InvalidDataException
            SetStatus(ex.Message, StatusKind.Error)
        Catch ex As UnauthorizedAccessException
            SetStatus("Auf die ausgewählte CSV-Datei kann nicht zugegriffen werden.", StatusKind.Error)
        Catch ex As IOException
            SetStatus("CSV-Datei konnte nicht gelesen werden: " & ex.Message, StatusKind.Error)
        Catch ex As Exception
            SetStatus("CSV-Datei konnte nicht verarbeitet werden: " & ex.Message, StatusKind.Error)
        Finally
            ' SetBusy(False) recomputes the Import button from _csvEntries, which is still the
            ' empty list from the reset whenever Read threw.
            SetBusy(False)
        End Try
    End Sub

    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs)
        If _isBusy Then Return

        If _csvEntries Is Nothing OrElse _csvEntries.Count = 0 Then
            SetStatus("Es liegen keine geprüften CSV-Einträge vor.", StatusKind.Error)
            Return
        End If

        ' Fails if the path text was edited or the file's size or write time changed. The reset
        ' forces a new verification before any import.
        If Not VerifiedCsvIsUnchanged() Then
            ResetVerifiedData()
            SetStatus("Die CSV-Datei wurde seit der Prüfung verändert. Bitte die Datei erneut prüfen.", StatusKind.Error)
            Return
        End If

        SetBusy(True)
        SetStatus("Einträge werden in den Heimdall-Passworttresor übernommen …", StatusKind.Working)

        Dim targetPath As String = Nothing
        Dim preferredVaultId As String = Nothing
        Dim failureReason As String = Nothing
        Dim rootPasswordBytes As Byte() = Nothing
        Dim payload As PasswordVaultPayload = Nothing
        Dim importedCount As Integer = 0

        Try
            ' The vault is resolved again here rather than reusing the value from load, so profile
            ' changes made since then are picked up. The early Returns below still run the Finally
            ' block.
            If Not TryResolveTargetVault(targetPath, preferredVaultId, failureReason) Then
                SetStatus(failureReason, StatusKind.Error)
                Return
            End If

            txtTargetVault.Text = targetPath
            ' The vault password is fetched for this import only and zeroed in Finally.
            rootPasswordBytes = SessionManager.GetDefaultFilePasswordBytes()
            If rootPasswordBytes Is Nothing OrElse rootPasswordBytes.Length = 0 Then
                SetStatus("Das Passwort des Heimdall-Passworttresors ist in der aktiven Sitzung nicht verfügbar.", StatusKind.Error)
                Return
            End If

            ' An existing vault is opened with the session password, and a missing one is created
            ' with the profile's vault id. Either way payload ends up ready for appending.
            If File.Exists(targetPath) Then
                If Not PasswordVaultFileService.LoadVaultWithPassword(targetPath, rootPasswordBytes, payload, failureReason) Then
                    SetStatus("Heimdall-Passworttresor konnte nicht geöffnet werden: " & failureReason, StatusKind.Error)
                    Return
                End If
            ElseIf Not PasswordVaultFileService.CreateNewVaultFile(targetPath, preferredVaultId, rootPasswordBytes, payload, failureReason) Then
                SetStatus("Heimdall-Passworttresor konnte nicht erstellt werden: " & failureReason, StatusKind.Error)
                Return
            End If

            If payload.Entries Is Nothing Then
                payload.Entries = New List(Of VaultItemPayload)()
            End If

            Dim nowUtc = DateTime.UtcNow
            ' Each row becomes a new item with a fresh GUID, and nothing is matched against
            ' existing entries, so importing the same file twice adds every row twice. Secrets are
            ' cloned so the payload and the CSV rows own separate buffers. Example: three rows
            ' give importedCount 3, and all three share one nowUtc timestamp.
            For Each sourceEntry In _csvEntries
                payload.Entries.Add(New VaultItemPayload() With {
                    .Id = Guid.NewGuid().ToString("D"),
                    .ItemType = "PasswordManager",
                    .AreaId = String.Empty,
                    .AreaNameSnapshot = String.Empty,
                    .CategoryId = String.Empty,
                    .CategoryNameSnapshot = String.Empty,
                    .Title = If(sourceEntry.Description, String.Empty),
                    .UserName = If(sourceEntry.UserName, String.Empty),
                    .Email = If(sourceEntry.Email, String.Empty),
                    .Url = If(sourceEntry.Url, String.Empty),
                    .SecretUtf8 = sourceEntry.GetPasswordCopy(),
                    .PinUtf8 = sourceEntry.GetPinCopy(),
                    .TotpSecretUtf8 = sourceEntry.GetTotpCopy(),
                    .RecoveryCodesUtf8 = Array.Empty(Of Byte)(),
                    .Notes = If(sourceEntry.Notes, String.Empty),
                    .CreatedAtUtc = nowUtc,
                    .UpdatedAtUtc = nowUtc
                })
                importedCount += 1
            Next

            ' Cleared so the message shown on a failed save comes only from the save call.
            failureReason = Nothing
            If Not PasswordVaultFileService.SaveVaultWithPassword(targetPath, rootPasswordBytes, payload, failureReason) Then
                SetStatus("Importierte Daten konnten nicht gespeichert werden: " & failureReason, StatusKind.Error)
                Return
            End If

            ' Rows and snapshot are dropped only after a successful save. After a failed save the
            ' rows remain, and SetBusy(False) re-enables Import so the user can retry.
            ClearCsvEntries()
            _verifiedCsvPath = String.Empty
            _verifiedCsvLength = 0
            _verifiedCsvWriteUtc = Date.MinValue
            txtEntryCount.Text = importedCount.ToString() & " Einträge übernommen"
            btnImport.IsEnabled = False
            SetStatus(importedCount.ToString() & " Einträge wurden erfolgreich in Heimdall übernommen.", StatusKind.Success)
        Catch ex As Exception
            SetStatus("CSV-Import fehlgeschlagen: " & ex.Message, StatusKind.Error)
        Finally
            ' Runs on every exit path, including the early Returns, so payload may still be
            ' Nothing here.
            PasswordVaultFileService.ClearSensitiveData(payload)
            SecureZero(rootPasswordBytes)
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when nothing was verified, the file is gone, the textbox path (made full,
    ''' compared case-insensitively) differs, or the length or write time differ. Any exception,
    ''' such as invalid path text in GetFullPath, also gives False. Example: pointing the textbox at
    ''' another file after verifying returns False.
    ''' </summary>
    Private Function VerifiedCsvIsUnchanged() As Boolean
        Try
            If String.IsNullOrWhiteSpace(_verifiedCsvPath) OrElse Not File.Exists(_verifiedCsvPath) Then Return False
            If Not String.Equals(Path.GetFullPath((If(txtCsvPath.Text, String.Empty)).Trim()), _verifiedCsvPath, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Dim fileInfo = New FileInfo(_verifiedCsvPath)
            Return fileInfo.Length = _verifiedCsvLength AndAlso fileInfo.LastWriteTimeUtc = _verifiedCsvWriteUtc
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Browse and Verify are enabled only when not busy and a session is logged in. After busy
    ''' ends, Import depends only on whether verified rows exist.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        _isBusy = value
        btnBrowse.IsEnabled = Not value AndAlso SessionManager.IsLoggedIn
        btnVerify.IsEnabled = Not value AndAlso SessionManager.IsLoggedIn
        If value Then
            btnImport.IsEnabled = False
        Else
            btnImport.IsEnabled = _csvEntries IsNot Nothing AndAlso _csvEntries.Count > 0
        End If
    End Sub

    ''' <summary>
    ''' Sets the message plus the top label and dot color. Working and Success use fixed RGB colors,
    ''' Error and Ready use theme resources. The Working label text is the same for verification and
    ''' import.
    ''' </summary>
    Private Sub SetStatus(message As String, kind As StatusKind)
        txtStatus.Text = If(message, String.Empty)

        Select Case kind
            Case StatusKind.Working
                txtTopStatus.Text = "Prüfung läuft"
                statusDot.Fill = New SolidColorBrush(Color.FromRgb(245, 158, 11))
                txtStatus.Foreground = TryCast(FindResource("BrushTextSecondary"), Brush)
            Case StatusKind.Success
                txtTopStatus.Text = "Bereit"
                statusDot.Fill = New SolidColorBrush(Color.FromRgb(34, 197, 94))
                txtStatus.Foreground = TryCast(FindResource("BrushTextSecondary"), Brush)
            Case StatusKind.Error
                txtTopStatus.Text = "Fehler"
                statusDot.Fill = TryCast(FindResource("BrushError"), Brush)
                txtStatus.Foreground = TryCast(FindResource("BrushError"), Brush)
            Case Else
                txtTopStatus.Text = "Bereit"
                statusDot.Fill = TryCast(FindResource("BrushTextMuted"), Brush)
                txtStatus.Foreground = TryCast(FindResource("BrushTextSecondary"), Brush)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the window to its unverified state: rows wiped, snapshot cleared, Import disabled.
    ''' </summary>
    Private Sub ResetVerifiedData()
        ClearCsvEntries()
        _verifiedCsvPath = String.Empty
        _verifiedCsvLength = 0
        _verifiedCsvWriteUtc = Date.MinValue
        txtEntryCount.Text = "0 Einträge"
        btnImport.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Zeroes each row's secret buffers before emptying the list. The grid is detached so it no
    ''' longer shows the cleared rows.
    ''' </summary>
    Private Sub ClearCsvEntries()
        If _csvEntries IsNot Nothing Then
            For Each entry In _csvEntries
                If entry IsNot Nothing Then
                    entry.ClearSensitiveData()
                End If
            Next
            _csvEntries.Clear()
        End If

        dgPreview.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' Wipes any secret buffers still held when the window closes.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        ClearCsvEntries()
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Builds the vault path from the profile's local storage directory plus a normalized vault
    ''' file name. The ByRef outputs are reset first, login and a profile path are required, and the
    ''' root secret copy is used only to decrypt the profile and is zeroed in Finally. Example:
    ''' storage "C:\Data" and file name "vault" give "C:\Data\vault.hpv".
    ''' </summary>
    Private Shared Function TryResolveTargetVault(ByRef targetPath As String, ByRef preferredVaultId As String, ByRef failureReason As String) As Boolean
        targetPath = Nothing
        preferredVaultId = Nothing
        failureReason = Nothing

        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(SessionManager.CurrentProfilePath) Then
            failureReason = "Für den CSV-Import muss ein Heimdall-Profil angemeldet sein."
            Return False
        End If

        Dim rootSecret As Byte() = Nothing
        Dim profilePayload As ProfilePayload = Nothing

        Try
            rootSecret = SessionManager.GetRootSecretCopy()
            If rootSecret Is Nothing OrElse rootSecret.Length = 0 Then
                failureReason = "Der Profil-Schlüssel der aktiven Heimdall-Sitzung ist nicht verfügbar."
                Return False
            End If

            If Not ProfileFileService.LoadPayloadWithRootSecret(SessionManager.CurrentProfilePath, rootSecret, profilePayload, failureReason) Then
                Return False
            End If
            If profilePayload Is Nothing Then
                failureReason = "Die Einstellungen des angemeldeten Profils konnten nicht gelesen werden."
                Return False
            End If
            If profilePayload.PasswordManager Is Nothing Then
                failureReason = "Für das angemeldete Profil ist kein Passworttresor eingerichtet."
                Return False
            End If
            If profilePayload.Storage Is Nothing Then
                failureReason = "Der lokale Heimdall-Speicherort ist nicht eingerichtet."
                Return False
            End If

            Dim localStoragePath = (If(profilePayload.Storage.LocalStoragePath, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(localStoragePath) Then
                failureReason = "Der lokale Heimdall-Speicherort ist nicht eingerichtet."
                Return False
            End If

            Dim settings = profilePayload.PasswordManager
            ' Falls back to the file-name part of LocalFilePath. Its directory is ignored, because
            ' the storage path always supplies the folder.
            Dim localFileName = NormalizeVaultFileName(settings.LocalFileName)
            If String.IsNullOrWhiteSpace(localFileName) Then
                localFileName = NormalizeVaultFileName(settings.LocalFilePath)
            End If
            If String.IsNullOrWhiteSpace(localFileName) Then
                failureReason = "Für das angemeldete Profil ist kein lokaler Passworttresor-Dateiname festgelegt."
                Return False
            End If

            targetPath = Path.GetFullPath(Path.Combine(localStoragePath, localFileName))
            preferredVaultId = (If(settings.VaultId, String.Empty)).Trim()
            Return True
        Catch ex As Exception
            failureReason = "Heimdall-Passworttresor konnte nicht bestimmt werden: " & ex.Message
            Return False
        Finally
            SecureZero(rootSecret)
        End Try
    End Function

    ''' <summary>
    ''' Strips any directory part and ensures a ".hpv" extension. Examples: "vault" becomes
    ''' "vault.hpv", "vault.txt" becomes "vault.txt.hpv", "Vault.HPV" stays unchanged, and empty
    ''' input returns an empty string.
    ''' </summary>
    Private Shared Function NormalizeVaultFileName(value As String) As String
        Dim fileName = Path.GetFileName((If(value, String.Empty)).Trim())
        If String.IsNullOrWhiteSpace(fileName) Then Return String.Empty

        If String.IsNullOrWhiteSpace(Path.GetExtension(fileName)) Then
            fileName &= ".hpv"
        End If

        If Not String.Equals(Path.GetExtension(fileName), ".hpv", StringComparison.OrdinalIgnoreCase) Then
            fileName &= ".hpv"
        End If

        Return fileName
    End Function

    ''' <summary>
    ''' Null and empty buffers are skipped; otherwise the bytes are overwritten with zeros in place.
    ''' </summary>
    Private Shared Sub SecureZero(buffer As Byte())
        If buffer Is Nothing OrElse buffer.Length = 0 Then Return
        CryptographicOperations.ZeroMemory(buffer)
    End Sub

    ''' <summary>
    ''' Chooses the label text and colors SetStatus applies.
    ''' </summary>
    Private Enum StatusKind
        Ready
        Working
        Success
        [Error]
    End Enum

    ''' <summary>
    ''' Parser with only shared members; the private constructor prevents instances.
    ''' </summary>
    Private NotInheritable Class CsvImportReader
        Private Sub New()
        End Sub

        Public Shared Function Read(filePath As String) As List(Of CsvImportEntry)
            If String.IsNullOrWhiteSpace(filePath) Then
                Throw New ArgumentException("CSV-Dateipfad fehlt.", NameOf(filePath))
            End If
            If Not File.Exists(filePath) Then
                Throw New FileNotFoundException("CSV-Datei wurde nicht gefunden.", filePath)
            End If

            Dim entries As New List(Of CsvImportEntry)()
            Try
                ' The True argument lets a byte order mark override UTF-8 detection. Quoted fields
                ' may contain semicolons. Whitespace is not trimmed, so leading or trailing spaces
                ' in passwords are preserved.
                Using parser = New TextFieldParser(filePath, System.Text.Encoding.UTF8, True)
                    parser.TextFieldType = FieldType.Delimited
                    parser.SetDelimiters(";")
                    parser.HasFieldsEnclosedInQuotes = True
                    parser.TrimWhiteSpace = False

                    ' A file with no records, not even a header, is rejected.
                    If parser.EndOfData Then
                        Throw New InvalidDataException("Die CSV-Datei ist leer.")
                    End If

                    ValidateHeaders(parser.ReadFields())

                    ' Counts records read, with the header as 1, so the first data row is reported
                    ' as row 2.
                    Dim lineNumber As Integer = 1
                    While Not parser.EndOfData
                        lineNumber += 1
                        Dim fields As String()
                        Try
                            fields = parser.ReadFields()
                        Catch ex As MalformedLineException
                            Throw New InvalidDataException("CSV-Zeile " & lineNumber.ToString() & " ist ungültig oder unvollständig.", ex)
                        End Try

                        ' Null records are skipped without error but still advance the row
                        ' counter.
                        If fields Is Nothing Then Continue While
                        ' Every data row must have exactly as many fields as the header. Example:
                        ' a row with 7 fields is rejected, and the message states 7 instead of 8.
                        If fields.Length <> ExpectedHeaders.Length Then
                            Throw New InvalidDataException("CSV-Zeile " & lineNumber.ToString() & " enthält " & fields.Length.ToString() & " statt " & ExpectedHeaders.Length.ToString() & " Feldern.")
                        End If

                        Dim entry As New CsvImportEntry() With {
                            .Description = SafeField(fields, 0),
                            .UserName = SafeField(fields, 1),
                            .PasswordUtf8 = Utf8Bytes(SafeField(fields, 2)),
                            .PinUtf8 = Utf8Bytes(SafeField(fields, 3)),
                            .Email = SafeField(fields, 4),
                            .Url = SafeField(fields, 5),
                            .TotpUtf8 = Utf8Bytes(SafeField(fields, 6)),
                            .Notes = SafeField(fields, 7)
                        }
                        entries.Add(entry)
                    End While
                End Using

                Return entries
            Catch
                For Each entry In entries
                    If entry IsNot Nothing Then
                        entry.ClearSensitiveData()
                    End If
                Next
                entries.Clear()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Requires exactly the expected names in order, compared case-sensitively. For example, a
        ''' first header written as "beschreibung" is rejected.
        ''' </summary>
        Private Shared Sub ValidateHeaders(headers As String())
            If headers Is Nothing OrElse headers.Length <> ExpectedHeaders.Length Then
                Throw New InvalidDataException("Die CSV-Kopfzeile ist ungültig. Erwartet werden genau die Spalten: " & String.Join(";", ExpectedHeaders))
            End If

            For i = 0 To ExpectedHeaders.Length - 1
                If Not String.Equals(headers(i), ExpectedHeaders(i), StringComparison.Ordinal) Then
                    Throw New InvalidDataException("Die CSV-Kopfzeile ist ungültig. Erwartet werden genau die Spalten: " & String.Join(";", ExpectedHeaders))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns an empty string for a null array, an out-of-range index or a null field.
        ''' </summary>
        Private Shared Function SafeField(fields As String(), index As Integer) As String
            If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return String.Empty
            Return If(fields(index), String.Empty)
        End Function

        ''' <summary>
        ''' Empty text maps to a shared zero-length array instead of a new buffer.
        ''' </summary>
        Private Shared Function Utf8Bytes(value As String) As Byte()
            If String.IsNullOrEmpty(value) Then Return Array.Empty(Of Byte)()
            Return System.Text.Encoding.UTF8.GetBytes(value)
        End Function
    End Class

    ''' <summary>
    ''' One parsed row. Secrets are stored as UTF-8 byte arrays so they can be zeroed, while
    ''' descriptive fields stay plain strings.
    ''' </summary>
    Private Class CsvImportEntry
        Public Property Description As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property Url As String = String.Empty
        Public Property Notes As String = String.Empty
        Public Property PasswordUtf8 As Byte() = Array.Empty(Of Byte)()
        Public Property PinUtf8 As Byte() = Array.Empty(Of Byte)()
        Public Property TotpUtf8 As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' Returns a clone, so zeroing this entry later does not affect the buffer handed to the
        ''' vault payload. An empty password returns the shared empty array.
        ''' </summary>
        Public Function GetPasswordCopy() As Byte()
            If PasswordUtf8 Is Nothing OrElse PasswordUtf8.Length = 0 Then Return Array.Empty(Of Byte)()
            Return DirectCast(PasswordUtf8.Clone(), Byte())
        End Function

        Public Function GetPinCopy() As Byte()
            If PinUtf8 Is Nothing OrElse PinUtf8.Length = 0 Then Return Array.Empty(Of Byte)()
            Return DirectCast(PinUtf8.Clone(), Byte())
        End Function

        Public Function GetTotpCopy() As Byte()
            If TotpUtf8 Is Nothing OrElse TotpUtf8.Length = 0 Then Return Array.Empty(Of Byte)()
            Return DirectCast(TotpUtf8.Clone(), Byte())
        End Function

        ''' <summary>
        ''' Zeroes the secret buffers in place before replacing them, then blanks the text fields.
        ''' </summary>
        Public Sub ClearSensitiveData()
            SecureZero(PasswordUtf8)
            SecureZero(PinUtf8)
            SecureZero(TotpUtf8)
            PasswordUtf8 = Array.Empty(Of Byte)()
            PinUtf8 = Array.Empty(Of Byte)()
            TotpUtf8 = Array.Empty(Of Byte)()
            Description = String.Empty
            UserName = String.Empty
            Email = String.Empty
            Url = String.Empty
            Notes = String.Empty
        End Sub
    End Class
End Class
