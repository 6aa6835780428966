Imports System.IO
Imports Microsoft.Win32
Imports WPFLernenUI.Heimdall.Core

''' <summary>
''' A WPF window that lets the user encrypt, decrypt, rewrap and inspect files with HeimdallCrypto,
''' using the key of the active SessionManager session. The browse handlers fill path text boxes and
''' suggest default output paths. The action handlers check their inputs with EnsureValue, get the
''' session key, call the crypto routine and report success or failure only through AppendLog, never
''' through dialogs. Every handler's byte arrays holding keys or file content go to SecureZero in a
''' Finally block, whether the operation succeeds or throws. Reading a header uses the path in the
''' encrypt output box, so it naturally follows an encryption run.
''' </summary>
Public Class CryptoTestWindow

    ''' <summary>
    ''' The handlers are attached after InitializeComponent because the named controls are only
    ''' created there; before that call the fields would be Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler btnBrowseEncryptInput.Click, AddressOf BtnBrowseEncryptInput_Click
        AddHandler btnBrowseEncryptOutput.Click, AddressOf BtnBrowseEncryptOutput_Click
        AddHandler btnBrowseDecryptInput.Click, AddressOf BtnBrowseDecryptInput_Click
        AddHandler btnBrowseDecryptOutput.Click, AddressOf BtnBrowseDecryptOutput_Click
        AddHandler btnEncrypt.Click, AddressOf BtnEncrypt_Click
        AddHandler btnDecrypt.Click, AddressOf BtnDecrypt_Click
        AddHandler btnRewrap.Click, AddressOf BtnRewrap_Click
        AddHandler btnReadHeader.Click, AddressOf BtnReadHeader_Click
    End Sub

    Private Sub BtnBrowseEncryptInput_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New OpenFileDialog()

        If ofd.ShowDialog() = True Then
            txtEncryptInput.Text = ofd.FileName

            ' The output path is only suggested when the box is empty, so a path the user already
            ' chose survives; for example, C:\a\report.pdf suggests C:\a\report.pdf.hcf5.
            If String.IsNullOrWhiteSpace(txtEncryptOutput.Text) Then
                txtEncryptOutput.Text = ofd.FileName & ".hcf5"
            End If
        End If
    End Sub

    Private Sub BtnBrowseEncryptOutput_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog() With {
            .Filter = "Heimdall Dateien (*.hcf5)|*.hcf5|Alle Dateien (*.*)|*.*"
        }

        If sfd.ShowDialog() = True Then
            txtEncryptOutput.Text = sfd.FileName
        End If
    End Sub

    Private Sub BtnBrowseDecryptInput_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New OpenFileDialog() With {
            .Filter = "Heimdall Dateien (*.hcf5)|*.hcf5|Alle Dateien (*.*)|*.*"
        }

        If ofd.ShowDialog() = True Then
            txtDecryptInput.Text = ofd.FileName

            If String.IsNullOrWhiteSpace(txtDecryptOutput.Text) Then
                ' Only the last extension is replaced, so C:\a\report.pdf.hcf5 becomes
                ' C:\a\report.pdf.dec.
                txtDecryptOutput.Text = Path.Combine(
                    Path.GetDirectoryName(ofd.FileName),
                    Path.GetFileNameWithoutExtension(ofd.FileName) & ".dec"
                )
            End If
        End If
    End Sub

    Private Sub BtnBrowseDecryptOutput_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog() With {
            .Filter = "Alle Dateien (*.*)|*.*"
        }

        If sfd.ShowDialog() = True Then
            txtDecryptOutput.Text = sfd.FileName
        End If
    End Sub

    Private Sub BtnEncrypt_Click(sender As Object, e As RoutedEventArgs)
        ' This is declared outside the Try so the Finally block can clear it; if a check fails
        ' before the key is fetched, SecureZero receives Nothing.
        Dim keyBytes As Byte() = Nothing

        Try
            EnsureValue(txtEncryptInput.Text, "Bitte eine Eingabedatei wählen.")

            If Not SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Keine aktive Session.")
            End If

            keyBytes = SessionManager.GetCurrentKeyCopy()

            If keyBytes Is Nothing OrElse keyBytes.Length = 0 Then
                Throw New InvalidOperationException("Session-Key fehlt.")
            End If

            Dim outputPath As String = txtEncryptOutput.Text

            ' GetValueOrDefault(True) treats an indeterminate checkbox as checked. In that case
            ' only the folder of the typed output path is kept and the file gets a random name. An
            ' output of just "x.hcf5" has no folder, so the input file's folder is used instead.
            If chkEncryptFileName.IsChecked.GetValueOrDefault(True) Then
                Dim folder As String = Path.GetDirectoryName(outputPath)

                If String.IsNullOrWhiteSpace(folder) Then
                    folder = Path.GetDirectoryName(txtEncryptInput.Text)
                End If

                Dim randomName = Helpers.FileNameGenerator.CreateRandomFileName(16, ".hcf5")
                outputPath = Path.Combine(folder, randomName)

            Else
                ' An output path is required only here, because the checked branch can fall back
                ' to the input's folder.
                EnsureValue(outputPath, "Bitte eine Ausgabedatei wählen.")
            End If

            HeimdallCrypto.EncryptFile(
                txtEncryptInput.Text,
                outputPath,
                keyBytes,
                HeimdallCrypto.TypeFlags.FileData,
                True,
                Nothing,
                Nothing
            )

            ' The path actually written, which may be random, is put back in the box so that Read
            ' Header opens the new file.
            txtEncryptOutput.Text = outputPath
            AppendLog("Verschlüsselt: " & outputPath)
        Catch ex As Exception
            AppendLog("FEHLER beim Verschlüsseln: " & ex.Message)
        Finally
            HeimdallCrypto.SecureZero(keyBytes)
        End Try
    End Sub

    Private Sub BtnDecrypt_Click(sender As Object, e As RoutedEventArgs)
        Dim encryptedBytes As Byte() = Nothing
        Dim decryptedBytes As Byte() = Nothing
        Dim keyBytes As Byte() = Nothing

        Try
            EnsureValue(txtDecryptInput.Text, "Bitte eine verschlüsselte Eingabedatei wählen.")
            EnsureValue(txtDecryptOutput.Text, "Bitte eine Ausgabedatei wählen.")

            If Not SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Keine aktive Session.")
            End If

            keyBytes = SessionManager.GetCurrentKeyCopy()

            If keyBytes Is Nothing OrElse keyBytes.Length = 0 Then
                Throw New InvalidOperationException("Session-Key fehlt.")
            End If

            ' The whole file is loaded into memory, because decryption works on byte arrays; both
            ' the ciphertext and the plaintext are cleared in Finally.
            encryptedBytes = File.ReadAllBytes(txtDecryptInput.Text)

            ' DecryptBytes is expected to fill this with the name stored in the file; if it stays
            ' empty, the output box path is used unchanged.
            Dim originalFileName As String = Nothing
            decryptedBytes = HeimdallCrypto.DecryptBytes(
                encryptedBytes,
                keyBytes,
                originalFileName
            )

            Dim outputPath As String = txtDecryptOutput.Text

            ' A stored name replaces the file name of the chosen output but keeps its folder.
            ' Path.GetFileName drops any directory parts of the stored name, so "docs\plan.txt"
            ' with output D:\out\x.dec gives D:\out\plan.txt.
            If Not String.IsNullOrWhiteSpace(originalFileName) Then
                Dim folder As String = Path.GetDirectoryName(txtDecryptOutput.Text)

                If String.IsNullOrWhiteSpace(folder) Then
                    folder = Path.GetDirectoryName(txtDecryptInput.Text)
                End If

                outputPath = Path.Combine(folder, Path.GetFileName(originalFileName))
            End If

            Dim targetDirectory = Path.GetDirectoryName(outputPath)

            ' A bare relative file name has no directory part; creation is then skipped and the
            ' file is written relative to the current directory.
            If Not String.IsNullOrWhiteSpace(targetDirectory) Then
                Directory.CreateDirectory(targetDirectory)
            End If

            File.WriteAllBytes(outputPath, decryptedBytes)
            ' The internal file name is added to the log only when the file contained one.
            AppendLog("Entschlüsselt: " & outputPath & If(String.IsNullOrWhiteSpace(originalFileName), String.Empty, " | interner Dateiname: " & originalFileName))
        Catch ex As Exception
            AppendLog("FEHLER beim Entschlüsseln: " & ex.Message)
        Finally
            HeimdallCrypto.SecureZero(encryptedBytes)
            HeimdallCrypto.SecureZero(decryptedBytes)
            HeimdallCrypto.SecureZero(keyBytes)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrap works on the file in the decrypt input box. The current session key is the old key,
    ''' and a key derived from the entered password is the new key.
    ''' </summary>
    Private Sub BtnRewrap_Click(sender As Object, e As RoutedEventArgs)
        Dim oldKeyBytes As Byte() = Nothing
        Dim newKeyBytes As Byte() = Nothing

        Try
            EnsureValue(txtDecryptInput.Text, "Bitte eine verschlüsselte Eingabedatei wählen.")
            EnsureValue(pwdNewRewrap.Password, "Bitte den neuen Key eingeben.")

            If Not SessionManager.IsLoggedIn Then
                Throw New InvalidOperationException("Keine aktive Session.")
            End If

            oldKeyBytes = SessionManager.GetCurrentKeyCopy()

            If oldKeyBytes Is Nothing OrElse oldKeyBytes.Length = 0 Then
                Throw New InvalidOperationException("Alter Session-Key fehlt.")
            End If

            Dim newKdfInfo As HeimdallCrypto.KdfHeaderInfo = Nothing
            ' newKdfInfo is filled by the helper, so RewrapFile receives the new key together with
            ' the exact settings used to derive it.
            newKeyBytes = Build32ByteKeyFromText(pwdNewRewrap.Password, newKdfInfo)

            HeimdallCrypto.RewrapFile(
                txtDecryptInput.Text,
                oldKeyBytes,
                newKeyBytes,
                newKdfInfo
            )

            AppendLog("Rewrap erfolgreich: " & txtDecryptInput.Text)
        Catch ex As Exception
            AppendLog("FEHLER beim Rewrap: " & ex.Message)
        Finally
            HeimdallCrypto.SecureZero(oldKeyBytes)
            HeimdallCrypto.SecureZero(newKeyBytes)
        End Try
    End Sub

    Private Sub BtnReadHeader_Click(sender As Object, e As RoutedEventArgs)
        Dim fileBytes As Byte() = Nothing

        Try
            ' The path comes from the encrypt output box, not the decrypt input box, so this
            ' inspects the file last chosen or produced for encryption.
            EnsureValue(txtEncryptOutput.Text, "Bitte zuerst eine verschlüsselte Datei wählen oder erzeugen.")

            fileBytes = File.ReadAllBytes(txtEncryptOutput.Text)

            ' Any exception, including one raised while reading fields of the result, ends in the
            ' Catch block and is logged.
            Dim headerInfo As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(fileBytes)

            AppendLog("Header gelesen:")
            AppendLog("  TypeFlag: " & headerInfo.TypeFlag.ToString())
            ' EntryId is shown as continuous hex, so bytes 0A FF print as "0AFF".
            AppendLog("  EntryId: " & BitConverter.ToString(headerInfo.EntryId).Replace("-", ""))
            AppendLog("  Verschlüsselte Metadaten: " & headerInfo.HasEncryptedMetadata.ToString())
            AppendLog("  Metadata Length: " & headerInfo.MetadataLength.ToString())
            AppendLog("  Content Length: " & headerInfo.ContentLength.ToString())
            AppendLog("  Wrapped DEK Länge: " & headerInfo.WrappedDek.Length.ToString())
            AppendLog("  Payload-Datei: " & txtEncryptOutput.Text)
        Catch ex As Exception
            AppendLog("FEHLER beim Header-Lesen: " & ex.Message)
        Finally
            HeimdallCrypto.SecureZero(fileBytes)
        End Try
    End Sub

    ''' <summary>
    ''' The password is turned into key material by KeyDerivationService. The KDF name, memory,
    ''' iterations, parallelism and salt are copied into kdfInfo so the caller passes them along
    ''' with the key. The returned key is whatever array the service produced; no length is checked
    ''' here.
    ''' </summary>
    Private Function Build32ByteKeyFromText(ByVal value As String, ByRef kdfInfo As HeimdallCrypto.KdfHeaderInfo) As Byte()
        Dim derivationResult As KeyDerivationResult = KeyDerivationService.CreateDerivedKey(value)

        kdfInfo = New HeimdallCrypto.KdfHeaderInfo With {
            .KdfName = derivationResult.KdfName,
            .MemoryKiB = derivationResult.MemoryKiB,
            .Iterations = derivationResult.Iterations,
            .Parallelism = derivationResult.Parallelism,
            .Salt = derivationResult.Salt
        }

        Return derivationResult.Key
    End Function

    ''' <summary>
    ''' Missing input becomes an exception so the caller's Catch block logs the message; text
    ''' containing only whitespace counts as missing.
    ''' </summary>
    Private Sub EnsureValue(ByVal value As String, ByVal message As String)
        If String.IsNullOrWhiteSpace(value) Then
            Throw New InvalidOperationException(message)
        End If
    End Sub

    Private Sub AppendLog(ByVal message As String)
        ' Each entry gets a local HH:mm:ss timestamp, and the box scrolls so the newest line stays
        ' visible.
        txtLog.AppendText($"[{DateTime.Now:HH:mm:ss}] {message}{Environment.NewLine}")
        txtLog.ScrollToEnd()
    End Sub

End Class
