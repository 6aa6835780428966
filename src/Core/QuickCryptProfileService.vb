Imports System.IO
Imports System.Security.Cryptography
Imports WPFLernenUI.Heimdall.Models
Imports WPFLernenUI.Heimdall.Services

Namespace Core
''' <summary>
''' QuickCrypt settings and QuickKeys of the logged-in profile. They live in ProfilePayload.QuickCrypt
''' and are read from and written to the profile file on every call, so no key stays in memory
''' between calls.
''' </summary>
Public NotInheritable Class QuickCryptProfileService
    Public Const MaximumKeys As Integer = 8

    ''' <summary>
    ''' Set by the main window: True while a critical operation (for example a profile password
    ''' change) runs, during which the profile file must not be written.
    ''' </summary>
    Public Shared Property CriticalOperationCheck As Func(Of Boolean)

    Private Sub New()
    End Sub

    Public Shared Function IsCriticalOperationActive() As Boolean
        Dim check = CriticalOperationCheck
        Return check IsNot Nothing AndAlso check()
    End Function

    ''' <summary>
    ''' A fresh copy read from the profile file. Disposing it zeroes its key bytes.
    ''' </summary>
    Public Shared Function ReadSnapshot() As QuickCryptSnapshot
        Dim path = SessionManager.CurrentProfilePath
        Dim rootSecret = RequireSession(path)
        Dim payload As ProfilePayload = Nothing
        Try
            payload = Load(path, rootSecret)
            Dim data = payload.QuickCrypt
            ' Detached from the payload, so wiping the payload leaves the snapshot's keys intact.
            payload.QuickCrypt = Nothing
            Return New QuickCryptSnapshot With {.Data = data}
        Finally
            CryptographicOperations.ZeroMemory(rootSecret)
            Wipe(payload)
        End Try
    End Function

    ''' <summary>
    ''' Loads the profile, applies the change to its QuickCrypt part and saves it, all under the
    ''' profile's write guard.
    ''' </summary>
    Public Shared Sub Mutate(change As Action(Of QuickCryptProfilePayload))
        If change Is Nothing Then Throw New ArgumentNullException(NameOf(change))
        If IsCriticalOperationActive() Then Throw New InvalidOperationException("Bitte den laufenden Vorgang abschließen lassen.")
        Dim path = SessionManager.CurrentProfilePath
        Dim rootSecret = RequireSession(path)
        Dim payload As ProfilePayload = Nothing
        Try
            Using ProfileWriteGuard.Acquire(path)
                payload = Load(path, rootSecret)
                change(payload.QuickCrypt)
                Dim failure As String = Nothing
                If Not ProfileFileService.SavePayloadWithRootSecret(path, rootSecret, payload, failure) Then
                    Throw New IOException("Das Profil konnte nicht gespeichert werden: " & failure)
                End If
            End Using
        Finally
            CryptographicOperations.ZeroMemory(rootSecret)
            Wipe(payload)
        End Try
    End Sub

    Public Shared Sub RememberKey(keyId As String)
        Mutate(Sub(d) d.Settings.LastUsedKeyId = If(keyId, String.Empty))
    End Sub

    ''' <summary>
    ''' Stores a copy of the key under the given name; the caller may zero its own key bytes
    ''' afterwards.
    ''' </summary>
    Public Shared Sub AddKey(name As String, key As QuickCryptKeyPayload)
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        Dim cleanName = CheckName(name)
        Mutate(Sub(d)
                   If d.Keys.Count >= MaximumKeys Then Throw New InvalidOperationException("Alle acht QuickKey-Plätze sind belegt.")
                   If d.Keys.Any(Function(k) String.Equals(k.KeyId, key.KeyId, StringComparison.OrdinalIgnoreCase)) Then
                       Throw New InvalidOperationException("Dieser QuickKey ist bereits im Profil gespeichert.")
                   End If
                   d.Keys.Add(New QuickCryptKeyPayload With {
                       .KeyId = key.KeyId, .DisplayName = cleanName,
                       .KeyBytes = CType(key.KeyBytes?.Clone(), Byte()), .PasswordSalt = CType(key.PasswordSalt?.Clone(), Byte()),
                       .MemoryKiB = key.MemoryKiB, .Iterations = key.Iterations, .Parallelism = key.Parallelism})
               End Sub)
    End Sub

    Public Shared Sub RenameKey(keyId As String, name As String)
        Dim cleanName = CheckName(name)
        Mutate(Sub(d) FindKey(d, keyId).DisplayName = cleanName)
    End Sub

    ''' <summary>
    ''' Removes the key and clears the default and last-used choices that point at it.
    ''' </summary>
    Public Shared Sub DeleteKey(keyId As String)
        Mutate(Sub(d)
                   Dim key = FindKey(d, keyId)
                   d.Keys.Remove(key)
                   If key.KeyBytes IsNot Nothing Then CryptographicOperations.ZeroMemory(key.KeyBytes)
                   If String.Equals(d.Settings.DefaultKeyId, keyId, StringComparison.OrdinalIgnoreCase) Then d.Settings.DefaultKeyId = String.Empty
                   If String.Equals(d.Settings.LastUsedKeyId, keyId, StringComparison.OrdinalIgnoreCase) Then d.Settings.LastUsedKeyId = String.Empty
               End Sub)
    End Sub

    Private Shared Function CheckName(name As String) As String
        Dim cleanName = If(name, String.Empty).Trim()
        If cleanName.Length = 0 OrElse cleanName.Length > 80 Then Throw New ArgumentException("Bitte einen Namen mit 1 bis 80 Zeichen eingeben.")
        Return cleanName
    End Function

    Private Shared Function FindKey(data As QuickCryptProfilePayload, keyId As String) As QuickCryptKeyPayload
        Dim key = data.Keys.FirstOrDefault(Function(k) String.Equals(k.KeyId, keyId, StringComparison.OrdinalIgnoreCase))
        If key Is Nothing Then Throw New InvalidOperationException("Der QuickKey ist nicht mehr im Profil vorhanden.")
        Return key
    End Function

    Private Shared Function RequireSession(path As String) As Byte()
        Dim rootSecret = SessionManager.GetRootSecretCopy()
        If Not SessionManager.IsLoggedIn OrElse String.IsNullOrWhiteSpace(path) OrElse rootSecret Is Nothing Then
            If rootSecret IsNot Nothing Then CryptographicOperations.ZeroMemory(rootSecret)
            Throw New InvalidOperationException("Bitte ein Profil anmelden, um QuickCrypt mit QuickKeys zu verwenden.")
        End If
        Return rootSecret
    End Function

    Private Shared Function Load(path As String, rootSecret As Byte()) As ProfilePayload
        Dim payload As ProfilePayload = Nothing
        Dim failure As String = Nothing
        If Not ProfileFileService.LoadPayloadWithRootSecret(path, rootSecret, payload, failure) OrElse payload Is Nothing Then
            Throw New IOException("Das Profil konnte nicht gelesen werden: " & failure)
        End If
        ' The views read Settings and Keys directly; a null stored in the JSON would leave them Nothing.
        If payload.QuickCrypt Is Nothing Then payload.QuickCrypt = New QuickCryptProfilePayload()
        If payload.QuickCrypt.Settings Is Nothing Then payload.QuickCrypt.Settings = New QuickCryptSettingsPayload()
        If payload.QuickCrypt.Keys Is Nothing Then payload.QuickCrypt.Keys = New List(Of QuickCryptKeyPayload)()
        Return payload
    End Function

    Private Shared Sub Wipe(payload As ProfilePayload)
        If payload Is Nothing Then Return
        If payload.DefaultFilePasswordBytes IsNot Nothing Then CryptographicOperations.ZeroMemory(payload.DefaultFilePasswordBytes)
        ' Disposing a snapshot over the payload's QuickCrypt part zeroes its key bytes.
        Dim keys As New QuickCryptSnapshot With {.Data = payload.QuickCrypt}
        keys.Dispose()
    End Sub
End Class
End Namespace
