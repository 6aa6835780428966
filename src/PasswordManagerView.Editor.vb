' Runs the editor side of the password manager view. It copies a selected entry into the form,
' writes the form back into an entry, restores a deleted entry, and keeps the area, area-filter
' and category combo boxes in step with the current vault. The password, PIN, TOTP secret and
' recovery codes are held in private UTF-8 byte buffers. The visible PasswordBox or TextBox only
' shows a buffer and is refilled whenever visibility is toggled. While code writes into controls,
' _isLoadingEditor is raised so the change handlers return early; only user edits reach the
' buffers and mark the editor dirty. WriteEditorToEntry reads secrets from those buffers, so they
' hold the last LoadEditor or ClearEditor result plus any later user edits.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models


Partial Public Class PasswordManagerView
    Inherits UserControl

#Region "Editor"

    ''' <summary>
    ''' Puts a deleted entry back into _entries and saves at once. Both outcomes reselect and reload
    ''' the entry. Only a successful save leaves the editor clean; after a failed save the entry
    ''' stays in memory and the editor stays dirty, so the change is still pending.
    ''' </summary>
    Private Sub RestoreDeletedEntry(deletedEntry As PasswordManagerEntry, deletedIndex As Integer)
        If deletedEntry Is Nothing Then
            Return
        End If

        ' The deletion record kept under this Id is removed before the entry is reinserted and
        ' saved.
        RemoveTombstone(deletedEntry.Id)

        ' Restoring counts as a change, so the modification time moves forward.
        deletedEntry.UpdatedAtUtc = DateTime.UtcNow

        ' Clamps the old position into the current list bounds. With 5 entries, a stored index of
        ' 7 becomes 5 (an append) and -1 becomes 0, so Insert never gets an out-of-range index.
        Dim insertionIndex As Integer = Math.Max(0, Math.Min(deletedIndex, _entries.Count))
        _entries.Insert(insertionIndex, deletedEntry)

        Dim saveError As String = Nothing

        ' Failure path: the entry is already back in _entries even though the file was not
        ' written.
        If Not SaveVaultFile(saveError) Then
            RefreshEntryView()
            UpdateListStatus()

            ' Marks the selection below as set by code; Finally lowers the flag even if assigning
            ' SelectedItem throws.
            _isRestoringEntrySelection = True
            Try
                lstPasswordEntries.SelectedItem = deletedEntry
            Finally
                _isRestoringEntrySelection = False
            End Try

            LoadEditor(deletedEntry)
            ' The editor is marked dirty because the restore is not yet on disk. The status text
            ' carries the save error.
            SetEditorDirty(True)
            SetStatus($"Eintrag wurde im Editor wiederhergestellt, konnte aber noch nicht in der Passwortdatei gespeichert werden: {saveError}")

            Return
        End If

        RefreshEntryView()
        UpdateListStatus()

        _isRestoringEntrySelection = True
        Try
            lstPasswordEntries.SelectedItem = deletedEntry
        Finally
            _isRestoringEntrySelection = False
        End Try

        LoadEditor(deletedEntry)
        SetEditorDirty(False)
        SetReadyState(True)
        SetStatus("Eintrag wiederhergestellt und verschlüsselt gespeichert.")
    End Sub

    ''' <summary>
    ''' Fills every editor control from the entry and ends in a clean, ready state. The whole load
    ''' runs with _isLoadingEditor raised so the text and password change handlers in this file
    ''' return early instead of marking the editor dirty.
    ''' </summary>
    Private Sub LoadEditor(entry As PasswordManagerEntry)
        If entry Is Nothing Then
            Return
        End If

        _isLoadingEditor = True
        _currentEntry = entry

        txtTitle.Text = entry.Title
        ' The area is set first and the category items are rebuilt for that area before the
        ' category is chosen, because the category combo only holds one area's categories.
        SetAreaComboValue(entry.AreaId, entry.Scope)
        RefreshCategoryEditorItems(entry.AreaId)
        SetCategoryComboValue(entry.CategoryId, entry.Category)
        txtUserName.Text = entry.UserName
        txtEmail.Text = entry.Email
        txtUrl.Text = entry.Url
        txtNotes.Text = entry.Notes

        ' Buffers must be filled before the Apply calls below, which read the text they show from
        ' these buffers.
        LoadSensitiveEditorBuffers(entry)

        ' With this preference off, the show or hide state of the previous entry carries over to
        ' the new one.
        If _preferences.HideSensitiveFieldsOnEntryChange Then
            _passwordHidden = True
            _pinHidden = True
            _totpHidden = True
            _recoveryHidden = True
        End If

        ApplyPasswordVisibility()
        ApplyAuxiliarySensitiveVisibility()
        UpdatePasswordStrength(GetCurrentPasswordPlainText())
        SetReadyState(True)

        ' The flag is lowered before the dirty state is reset, so the editor ends clean after the
        ' load.
        _isLoadingEditor = False
        SetEditorDirty(False)
    End Sub

    ''' <summary>
    ''' Returns False and leaves the entry untouched when the area or category cannot be resolved,
    ''' because all assignments come after both lookups. Category resolution takes the area that was
    ''' just resolved.
    ''' </summary>
    Private Function WriteEditorToEntry(entry As PasswordManagerEntry, isNewEntry As Boolean) As Boolean
        Dim resolvedArea As VaultAreaDefinition = Nothing
        If Not TryResolveEditorArea(entry, isNewEntry, resolvedArea) Then
            Return False
        End If

        Dim resolvedCategory As VaultCategoryDefinition = Nothing
        If Not TryResolveEditorCategory(entry, isNewEntry, resolvedArea, resolvedCategory) Then
            Return False
        End If

        ' Title, user name, e-mail and URL are trimmed; the notes below are stored exactly as
        ' typed.
        entry.Title = txtTitle.Text.Trim()
        entry.AreaId = resolvedArea.Id
        entry.Scope = resolvedArea.Name
        ' The missing flags are cleared because the entry now points at definitions that were just
        ' resolved.
        entry.IsAreaMissing = False

        ' A Nothing category means the entry has no category, so both id and name are stored
        ' blank.
        If resolvedCategory Is Nothing Then
            entry.CategoryId = String.Empty
            entry.Category = String.Empty
            entry.IsCategoryMissing = False
        Else
            entry.CategoryId = resolvedCategory.Id
            entry.Category = resolvedCategory.Name
            entry.IsCategoryMissing = False
        End If

        entry.UserName = txtUserName.Text.Trim()
        entry.Email = txtEmail.Text.Trim()
        entry.Url = txtUrl.Text.Trim()

        ' Secrets come from the byte buffers, not from the controls. When hidden, the recovery
        ' codes box shows only a mask.
        entry.SetPinBytes(_pinPlainBytes)
        entry.SetPasswordBytes(_passwordPlainBytes)
        entry.SetTotpSecretBytes(_totpPlainBytes)
        entry.SetRecoveryCodesBytes(_recoveryPlainBytes)

        entry.Notes = txtNotes.Text
        entry.UpdatedAtUtc = DateTime.UtcNow

        Return True
    End Function

    ''' <summary>
    ''' Resets the form to a blank new-entry state. The default area is preselected and its
    ''' categories are listed, but no category is chosen. The editor ends not ready and clean.
    ''' </summary>
    Private Sub ClearEditor()
        _isLoadingEditor = True
        _currentEntry = Nothing

        ' The list control is checked for Nothing before its selection is cleared.
        If lstPasswordEntries IsNot Nothing Then
            lstPasswordEntries.SelectedItem = Nothing
        End If

        txtTitle.Text = String.Empty

        Dim defaultArea = GetDefaultEditorArea()
        If defaultArea Is Nothing Then
            SetAreaComboValue(String.Empty, String.Empty)
            RefreshCategoryEditorItems(String.Empty)
        Else
            SetAreaComboValue(defaultArea.Id, defaultArea.Name)
            RefreshCategoryEditorItems(defaultArea.Id)
        End If

        SetCategoryComboValue(String.Empty, String.Empty)

        txtUserName.Text = String.Empty
        txtEmail.Text = String.Empty
        txtUrl.Text = String.Empty
        txtNotes.Text = String.Empty
        ' Buffers are emptied before the visibility calls so those calls refill the controls with
        ' empty text.
        ClearCurrentPasswordBytes()
        ClearAuxiliarySensitiveBytes()

        _passwordHidden = True
        _pinHidden = True
        _totpHidden = True
        _recoveryHidden = False
        ApplyPasswordVisibility()
        ApplyAuxiliarySensitiveVisibility()
        UpdatePasswordStrength(String.Empty)
        SetReadyState(False)
        _isLoadingEditor = False
        SetEditorDirty(False)
    End Sub

    Private Sub btnCopyUserName_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(txtUserName.Text.Trim(), "Benutzername", False)
    End Sub

    Private Sub btnCopyEmail_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(txtEmail.Text.Trim(), "E-Mail", False)
    End Sub

    Private Sub btnCopyUrl_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(txtUrl.Text.Trim(), "URL", False)
    End Sub

    Private Sub btnCopyPin_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(GetCurrentPinPlainText(), "PIN", True)
    End Sub

    Private Sub btnCopyPassword_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(GetCurrentPasswordPlainText(), "Passwort", True)
    End Sub

    Private Sub btnCopyTotp_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(GetCurrentTotpPlainText(), "TOTP-Schlüssel", True)
    End Sub

    Private Sub btnCopyRecoveryCodes_Click(sender As Object, e As RoutedEventArgs)
        CopyTextToClipboard(GetCurrentRecoveryCodesPlainText(), "Wiederherstellungscodes", True)
    End Sub

    ''' <summary>
    ''' Copies a value and reports the result in the status line. Blank or whitespace-only values
    ''' are not copied. Only sensitive fields can get automatic clearing; clearSeconds stays 0 for
    ''' the rest, and the status wording follows the same value. Any exception from the clipboard
    ''' service is caught and shown.
    ''' </summary>
    Private Sub CopyTextToClipboard(value As String, fieldName As String, isSensitive As Boolean)
        If String.IsNullOrWhiteSpace(value) Then
            SetStatus($"Kein {fieldName} zum Kopieren vorhanden.")
            Return
        End If

        Try
            Dim clearSeconds As Integer = 0

            If isSensitive AndAlso _preferences.ClipboardEraseEnabled Then
                ' The stored seconds pass through ClampInteger with the arguments 10, 120 and 30
                ' before use.
                clearSeconds = ClampInteger(_preferences.ClipboardEraseSeconds, 10, 120, 30)
            End If

            PasswordManagerClipboardService.CopyText(value, clearSeconds)

            If clearSeconds > 0 Then
                SetStatus($"{fieldName} kopiert. Die Zwischenablage wird nach {clearSeconds} Sekunden automatisch geleert.")
            Else
                SetStatus($"{fieldName} kopiert.")
            End If

        Catch ex As Exception
            SetStatus($"{fieldName} konnte nicht kopiert werden: {ex.Message}")
        End Try
    End Sub

    Private Sub btnOpenUrl_Click(sender As Object, e As RoutedEventArgs)
        Dim rawUrl As String = txtUrl.Text.Trim()

        If String.IsNullOrWhiteSpace(rawUrl) Then
            SetStatus("Keine URL vorhanden.")
            Return
        End If

        Try
            If Not rawUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
               Not rawUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                rawUrl = "https://" & rawUrl
            End If

            ' UseShellExecute hands the URL to the shell's default handler instead of trying to
            ' start it as an executable.
            Dim psi As New ProcessStartInfo(rawUrl) With {
                .UseShellExecute = True
            }

            Process.Start(psi)
            SetStatus("URL geöffnet.")

        Catch ex As Exception
            SetStatus($"URL konnte nicht geöffnet werden: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Zusatzfunktionen im Editor"

    ''' <summary>
    ''' Only flips the flag; ApplyPasswordVisibility moves the buffer text into whichever control is
    ''' now shown.
    ''' </summary>
    Private Sub btnTogglePassword_Click(sender As Object, e As RoutedEventArgs)
        _passwordHidden = Not _passwordHidden
        ApplyPasswordVisibility()
    End Sub

    Private Sub btnGeneratePassword_Click(sender As Object, e As RoutedEventArgs)
        ' The generator opens only when logged in, when the editor is ready, and when no save or
        ' pending-change resolution is running.
        If Not SessionManager.IsLoggedIn OrElse Not _isReady OrElse _isSavingVault OrElse _isResolvingPendingChanges Then
            Return
        End If

        PasswordManagerPasswordGeneratorSlider.ShowGenerator()
    End Sub

    Private Sub pwdPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ' Only the visible control may feed the buffer, so stale text in the collapsed TextBox
        ' never overwrites it. The strength display and dirty flag follow each edit.
        If _passwordHidden Then
            SetCurrentPasswordPlainText(pwdPassword.Password)
            UpdatePasswordStrength(pwdPassword.Password)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub txtPassword_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ' Mirror of the PasswordBox handler for the plain-text box shown when the password is
        ' visible.
        If Not _passwordHidden Then
            SetCurrentPasswordPlainText(txtPassword.Text)
            UpdatePasswordStrength(txtPassword.Text)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub btnTogglePin_Click(sender As Object, e As RoutedEventArgs)
        _pinHidden = Not _pinHidden
        ApplyAuxiliarySensitiveVisibility()
    End Sub

    Private Sub btnToggleTotp_Click(sender As Object, e As RoutedEventArgs)
        _totpHidden = Not _totpHidden
        ApplyAuxiliarySensitiveVisibility()
    End Sub

    Private Sub btnToggleRecoveryCodes_Click(sender As Object, e As RoutedEventArgs)
        _recoveryHidden = Not _recoveryHidden
        ApplyAuxiliarySensitiveVisibility()
    End Sub

    Private Sub pwdPin_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ' Same visible-control rule as the password pair, writing into the PIN buffer.
        If _pinHidden Then
            SetSensitiveEditorText(_pinPlainBytes, pwdPin.Password)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub txtPin_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        If Not _pinHidden Then
            SetSensitiveEditorText(_pinPlainBytes, txtPin.Text)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub pwdTotpSecret_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ' Same visible-control rule, writing into the TOTP secret buffer.
        If _totpHidden Then
            SetSensitiveEditorText(_totpPlainBytes, pwdTotpSecret.Password)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub txtTotpSecret_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        If Not _totpHidden Then
            SetSensitiveEditorText(_totpPlainBytes, txtTotpSecret.Text)
            MarkEditorDirty()
        End If
    End Sub

    Private Sub txtRecoveryCodes_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ' Edits are taken only when visible. When hidden the box holds the bullet mask, which must
        ' never be stored as recovery codes.
        If Not _recoveryHidden Then
            SetSensitiveEditorText(_recoveryPlainBytes, txtRecoveryCodes.Text)
            MarkEditorDirty()
        End If
    End Sub

#End Region

#Region "Editor interner Passwortkennwort"

    ''' <summary>
    ''' Decodes the password buffer as UTF-8; a Nothing or empty buffer yields an empty string.
    ''' </summary>
    Private Function GetCurrentPasswordPlainText() As String
        If _passwordPlainBytes Is Nothing OrElse _passwordPlainBytes.Length = 0 Then
            Return String.Empty
        End If

        Return Encoding.UTF8.GetString(_passwordPlainBytes)
    End Function

    ''' <summary>
    ''' A Nothing value is treated as empty. The temporary UTF-8 array is passed to SecureZeroSafe
    ''' in Finally even if storing fails; the buffer keeps its own clone.
    ''' </summary>
    Private Sub SetCurrentPasswordPlainText(value As String)
        Dim bytes As Byte() = Nothing

        Try
            bytes = Encoding.UTF8.GetBytes(If(value, String.Empty))
            SetCurrentPasswordBytes(bytes)

        Finally
            SecureZeroSafe(bytes)
        End Try
    End Sub

    ''' <summary>
    ''' The old buffer is cleared before it is replaced. Empty input yields an empty array rather
    ''' than Nothing. Otherwise a clone is stored, so callers can wipe their own array right
    ''' afterwards, as SetCurrentPasswordBytes' callers do.
    ''' </summary>
    Private Sub SetCurrentPasswordBytes(value As Byte())
        ClearCurrentPasswordBytes()

        If value Is Nothing OrElse value.Length = 0 Then
            _passwordPlainBytes = Array.Empty(Of Byte)()
            Return
        End If

        _passwordPlainBytes = CType(value.Clone(), Byte())
    End Sub

    Private Sub ClearCurrentPasswordBytes()
        SecureZeroSafe(_passwordPlainBytes)
        _passwordPlainBytes = Array.Empty(Of Byte)()
    End Sub

    ''' <summary>
    ''' Shows the password buffer in either the PasswordBox or the TextBox and relabels the toggle
    ''' button. The earlier flag value is restored rather than set to False, so a call from inside
    ''' LoadEditor or ClearEditor keeps their load state. Writing with the flag raised stops the
    ''' change handlers from storing the same text again and marking the editor dirty.
    ''' </summary>
    Private Sub ApplyPasswordVisibility()
        If pwdPassword Is Nothing OrElse txtPassword Is Nothing OrElse btnTogglePassword Is Nothing Then
            Return
        End If

        Dim wasLoadingEditor As Boolean = _isLoadingEditor
        _isLoadingEditor = True

        Try
            Dim currentText = GetCurrentPasswordPlainText()

            If _passwordHidden Then
                txtPassword.Visibility = Visibility.Collapsed
                pwdPassword.Visibility = Visibility.Visible
                pwdPassword.Password = currentText
                btnTogglePassword.Content = "Anzeigen"
            Else
                pwdPassword.Visibility = Visibility.Collapsed
                txtPassword.Visibility = Visibility.Visible
                txtPassword.IsReadOnly = False
                txtPassword.Text = currentText
                txtPassword.CaretIndex = txtPassword.Text.Length
                btnTogglePassword.Content = "Verbergen"
            End If
        Finally
            _isLoadingEditor = wasLoadingEditor
        End Try
    End Sub

#End Region

#Region "Editor interne Zusattskennwörter"

    ''' <summary>
    ''' Takes copies of all four secrets from the entry and stores clones in the editor buffers. The
    ''' entry's copies are passed to SecureZeroSafe in Finally, even if a step throws. The password
    ''' goes through SetCurrentPasswordBytes and the others go ByRef into their fields.
    ''' </summary>
    Private Sub LoadSensitiveEditorBuffers(entry As PasswordManagerEntry)
        Dim passwordBytes As Byte() = Nothing
        Dim pinBytes As Byte() = Nothing
        Dim totpBytes As Byte() = Nothing
        Dim recoveryBytes As Byte() = Nothing

        Try
            passwordBytes = entry.GetPasswordBytesCopy()
            pinBytes = entry.GetPinBytesCopy()
            totpBytes = entry.GetTotpSecretBytesCopy()
            recoveryBytes = entry.GetRecoveryCodesBytesCopy()

            SetCurrentPasswordBytes(passwordBytes)
            SetSensitiveEditorBytes(_pinPlainBytes, pinBytes)
            SetSensitiveEditorBytes(_totpPlainBytes, totpBytes)
            SetSensitiveEditorBytes(_recoveryPlainBytes, recoveryBytes)

        Finally
            SecureZeroSafe(passwordBytes)
            SecureZeroSafe(pinBytes)
            SecureZeroSafe(totpBytes)
            SecureZeroSafe(recoveryBytes)
        End Try
    End Sub

    ''' <summary>
    ''' PIN and TOTP use a PasswordBox and TextBox pair; recovery codes have only a multi-line
    ''' TextBox that shows a mask when hidden.
    ''' </summary>
    Private Sub ApplyAuxiliarySensitiveVisibility()
        ApplySensitiveSingleLineVisibility(pwdPin, txtPin, btnTogglePin, _pinPlainBytes, _pinHidden)
        ApplySensitiveSingleLineVisibility(pwdTotpSecret, txtTotpSecret, btnToggleTotp, _totpPlainBytes, _totpHidden)
        ApplySensitiveTextVisibility(txtRecoveryCodes, btnToggleRecoveryCodes, _recoveryPlainBytes, _recoveryHidden)
    End Sub

    ''' <summary>
    ''' Same switching as ApplyPasswordVisibility, with the controls, buffer and hidden state passed
    ''' in. The buffer is only read here.
    ''' </summary>
    Private Sub ApplySensitiveSingleLineVisibility(
        passwordBox As PasswordBox,
        textBox As TextBox,
        toggleButton As Button,
        buffer As Byte(),
        isHidden As Boolean
    )
        If passwordBox Is Nothing OrElse textBox Is Nothing OrElse toggleButton Is Nothing Then
            Return
        End If

        Dim wasLoadingEditor As Boolean = _isLoadingEditor
        _isLoadingEditor = True

        Try
            Dim currentText = DecodeSensitiveEditorText(buffer)

            If isHidden Then
                textBox.Visibility = Visibility.Collapsed
                passwordBox.Visibility = Visibility.Visible
                passwordBox.Password = currentText
                toggleButton.Content = "Anzeigen"
            Else
                passwordBox.Visibility = Visibility.Collapsed
                textBox.Visibility = Visibility.Visible
                textBox.IsReadOnly = False
                textBox.Text = currentText
                textBox.CaretIndex = textBox.Text.Length
                toggleButton.Content = "Verbergen"
            End If
        Finally
            _isLoadingEditor = wasLoadingEditor
        End Try
    End Sub

    ''' <summary>
    ''' Hidden recovery codes appear as one bullet per decoded character, and the box is read-only
    ''' so the mask cannot be edited. A 5-character ASCII buffer shows 5 bullets; a multi-byte UTF-8
    ''' character still counts as one.
    ''' </summary>
    Private Sub ApplySensitiveTextVisibility(
        textBox As TextBox,
        toggleButton As Button,
        buffer As Byte(),
        isHidden As Boolean
    )
        If textBox Is Nothing OrElse toggleButton Is Nothing Then
            Return
        End If

        Dim wasLoadingEditor As Boolean = _isLoadingEditor
        _isLoadingEditor = True

        Try
            If isHidden Then
                Dim charCount As Integer = If(buffer Is Nothing, 0, Encoding.UTF8.GetCharCount(buffer))
                textBox.Text = New String("●"c, charCount)
                textBox.IsReadOnly = True
                toggleButton.Content = "Anzeigen"
            Else
                textBox.IsReadOnly = False
                textBox.Text = DecodeSensitiveEditorText(buffer)
                textBox.CaretIndex = textBox.Text.Length
                toggleButton.Content = "Verbergen"
            End If
        Finally
            _isLoadingEditor = wasLoadingEditor
        End Try
    End Sub

    Private Function GetCurrentPinPlainText() As String
        Return DecodeSensitiveEditorText(_pinPlainBytes)
    End Function

    Private Function GetCurrentTotpPlainText() As String
        Return DecodeSensitiveEditorText(_totpPlainBytes)
    End Function

    Private Function GetCurrentRecoveryCodesPlainText() As String
        Return DecodeSensitiveEditorText(_recoveryPlainBytes)
    End Function

    ''' <summary>
    ''' Shared decoder used by all the auxiliary getters; a Nothing or empty buffer yields an empty
    ''' string.
    ''' </summary>
    Private Shared Function DecodeSensitiveEditorText(buffer As Byte()) As String
        If buffer Is Nothing OrElse buffer.Length = 0 Then
            Return String.Empty
        End If

        Return Encoding.UTF8.GetString(buffer)
    End Function

    ''' <summary>
    ''' target is ByRef so the caller's buffer field itself is replaced. The temporary encoded array
    ''' goes to SecureZeroSafe in Finally.
    ''' </summary>
    Private Sub SetSensitiveEditorText(ByRef target As Byte(), value As String)
        Dim bytes As Byte() = Nothing

        Try
            bytes = Encoding.UTF8.GetBytes(If(value, String.Empty))
            SetSensitiveEditorBytes(target, bytes)

        Finally
            SecureZeroSafe(bytes)
        End Try
    End Sub

    ''' <summary>
    ''' The previous contents are passed to SecureZeroSafe before the field is reassigned. Empty
    ''' input becomes an empty array; otherwise a clone is stored, independent of the caller's
    ''' array.
    ''' </summary>
    Private Sub SetSensitiveEditorBytes(ByRef target As Byte(), value As Byte())
        SecureZeroSafe(target)

        If value Is Nothing OrElse value.Length = 0 Then
            target = Array.Empty(Of Byte)()
            Return
        End If

        target = CType(value.Clone(), Byte())
    End Sub

    ''' <summary>
    ''' Each buffer goes to SecureZeroSafe and is then replaced by an empty array, so later reads
    ''' decode to empty text.
    ''' </summary>
    Private Sub ClearAuxiliarySensitiveBytes()
        SecureZeroSafe(_pinPlainBytes)
        SecureZeroSafe(_totpPlainBytes)
        SecureZeroSafe(_recoveryPlainBytes)

        _pinPlainBytes = Array.Empty(Of Byte)()
        _totpPlainBytes = Array.Empty(Of Byte)()
        _recoveryPlainBytes = Array.Empty(Of Byte)()
    End Sub

    ''' <summary>
    ''' Scores one point each for length of at least 10, length of at least 16, an uppercase letter,
    ''' a lowercase letter, a digit, and any non-letter-or-digit (spaces included). Example:
    ''' Passwort123! has length 12 and all four character kinds, which gives 5 and the rating stark.
    ''' An empty value shows a dash.
    ''' </summary>
    Private Sub UpdatePasswordStrength(password As String)
        If txtPasswordStrength Is Nothing Then
            Return
        End If

        If String.IsNullOrEmpty(password) Then
            txtPasswordStrength.Text = "Passwortstärke: -"
            Return
        End If

        Dim score As Integer = 0

        If password.Length >= 10 Then
            score += 1
        End If

        If password.Length >= 16 Then
            score += 1
        End If

        If password.Any(Function(character) Char.IsUpper(character)) Then
            score += 1
        End If

        If password.Any(Function(character) Char.IsLower(character)) Then
            score += 1
        End If

        If password.Any(Function(character) Char.IsDigit(character)) Then
            score += 1
        End If

        If password.Any(Function(character) Not Char.IsLetterOrDigit(character)) Then
            score += 1
        End If

        Dim strengthText As String

        ' Scores of 0 to 2 are weak; only a full 6 reaches the highest rating.
        Select Case score
            Case Is <= 2
                strengthText = "schwach"
            Case 3, 4
                strengthText = "mittel"
            Case 5
                strengthText = "stark"
            Case Else
                strengthText = "sehr stark"
        End Select

        txtPasswordStrength.Text = "Passwortstärke: " & strengthText
    End Sub

#End Region

#Region "Bereichs/Kategorieinitialisierung"

    ''' <summary>
    ''' Prepares the loaded vault's structure for the editor. Nothing lists or settings are replaced
    ''' with empty ones, the stored area filter is checked, and the area and category combos are
    ''' rebuilt with the default area preselected.
    ''' </summary>
    Private Sub InitializeStructureFromCurrentVault()

        If _currentVault Is Nothing Then
            Return
        End If

        If _currentVault.Areas Is Nothing Then
            _currentVault.Areas = New List(Of VaultAreaDefinition)()
        End If

        If _currentVault.Categories Is Nothing Then
            _currentVault.Categories = New List(Of VaultCategoryDefinition)()
        End If

        If _currentVault.Settings Is Nothing Then
            _currentVault.Settings = New PasswordVaultSettingsPayload()
        End If

        ' A blank, unknown or inactive preferred area is reset to empty, which matches the Alle
        ' filter item, and written back into the vault settings.
        Dim preferredAreaFilterId As String = If(_currentVault.Settings.PreferredAreaFilterId, String.Empty).Trim()
        Dim preferredArea As VaultAreaDefinition = FindAreaById(preferredAreaFilterId)

        If preferredArea Is Nothing OrElse Not preferredArea.IsActive Then
            preferredAreaFilterId = String.Empty
            _currentVault.Settings.PreferredAreaFilterId = String.Empty
        End If

        _persistedAreaFilterId = preferredAreaFilterId

        ' Raised while the combo boxes are rebuilt and lowered in Finally, even if a refresh
        ' throws.
        _isLoadingStructureControls = True

        Try
            RefreshAreaEditorItems()
            RefreshAreaFilterItems()
            SelectAreaFilter(preferredAreaFilterId)

            Dim defaultArea = GetDefaultEditorArea()
            If defaultArea Is Nothing Then
                SetAreaComboValue(String.Empty, String.Empty)
                RefreshCategoryEditorItems(String.Empty)
            Else
                SetAreaComboValue(defaultArea.Id, defaultArea.Name)
                RefreshCategoryEditorItems(defaultArea.Id)
            End If

            SetCategoryComboValue(String.Empty, String.Empty)
        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the structure combos without losing what the editor shows. Ids come from the
    ''' current entry and texts from the combos, captured before Items.Clear drops the selections.
    ''' </summary>
    Private Sub RefreshStructureControlsPreservingEditor()
        Dim selectedAreaId As String = _currentEntry?.AreaId
        If selectedAreaId Is Nothing Then
            selectedAreaId = String.Empty
        End If
        Dim selectedAreaText As String = GetComboBoxText(cmbScope)

        Dim selectedCategoryId As String = _currentEntry?.CategoryId
        If selectedCategoryId Is Nothing Then
            selectedCategoryId = String.Empty
        End If
        Dim selectedCategoryText As String = GetComboBoxText(cmbCategory)
        Dim selectedFilterId As String = GetSelectedAreaFilterId()

        _isLoadingStructureControls = True

        Try
            RefreshAreaEditorItems()
            RefreshAreaFilterItems()
            SelectAreaFilter(selectedFilterId)

            SetAreaComboValue(selectedAreaId, selectedAreaText)

            ' The area is resolved from the id and the typed text together. If it cannot be
            ' resolved, the raw id is used and the category list may end up empty.
            Dim resolvedArea = ResolveAreaFromEditorText(selectedAreaId, selectedAreaText)
            RefreshCategoryEditorItems(If(resolvedArea Is Nothing, selectedAreaId, resolvedArea.Id))

            SetCategoryComboValue(selectedCategoryId, selectedCategoryText)

        Finally
            _isLoadingStructureControls = False
        End Try
    End Sub

    Private Sub RefreshAreaEditorItems()
        If cmbScope Is Nothing Then
            Return
        End If

        cmbScope.Items.Clear()

        For Each area In GetActiveAreas()
            cmbScope.Items.Add(area)
        Next
    End Sub

    Private Sub RefreshAreaFilterItems()
        If cmbAreaFilter Is Nothing Then
            Return
        End If

        cmbAreaFilter.Items.Clear()
        ' The first item has an empty id, which is the value stored when no area filter applies.
        cmbAreaFilter.Items.Add(New UrlAreaFilterOption(String.Empty, "Alle"))

        For Each area In GetActiveAreas()
            cmbAreaFilter.Items.Add(New UrlAreaFilterOption(area.Id, area.Name))
        Next
    End Sub

    Private Sub RefreshCategoryEditorItems(areaId As String)
        If cmbCategory Is Nothing Then
            Return
        End If

        cmbCategory.Items.Clear()

        ' With no area, the category combo stays empty.
        If String.IsNullOrWhiteSpace(areaId) Then
            Return
        End If

        For Each category In GetActiveCategories(areaId)
            cmbCategory.Items.Add(category)
        Next
    End Sub

    ''' <summary>
    ''' Returns a new list of the non-null, active areas, ordered by SortOrder and then by name,
    ''' ignoring case in the current culture. For example, Gamma with order 0, and beta and Alpha
    ''' both with order 1, come out as Gamma, Alpha, beta.
    ''' </summary>
    Private Function GetActiveAreas() As List(Of VaultAreaDefinition)
        If _currentVault Is Nothing OrElse _currentVault.Areas Is Nothing Then
            Return New List(Of VaultAreaDefinition)()
        End If

        Return _currentVault.Areas _
            .Where(Function(area) area IsNot Nothing AndAlso area.IsActive) _
            .OrderBy(Function(area) area.SortOrder) _
            .ThenBy(Function(area) area.Name, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

#End Region
End Class
