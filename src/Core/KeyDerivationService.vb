' Turns a password into a 32-byte Argon2id key using the Konscious library. CreateDerivedKey draws
' a fresh 16-byte salt and applies the default cost settings. It returns the key together with
' that salt and those settings, and DeriveKey range-checks the same values before recomputing the
' key. The string overloads encode the password to UTF-8 and pass that copy to the byte overloads.
' A Finally block then hands the copy to HeimdallCrypto.SecureZero. Every path ends in
' DeriveInternal, and the class keeps no state.
Imports System.Security.Cryptography
Imports System.Text
Imports Konscious.Security.Cryptography
Namespace Core


''' <summary>
''' Leitet den 256-Bit-AES-Key für den Tresor mit Argon2id ab.
''' </summary>
Public NotInheritable Class KeyDerivationService
    ''' <summary>
    ''' Argon2 memory cost in KiB: 262144 KiB is 256 MiB for each derivation.
    ''' </summary>
    Public Const DefaultMemoryKiB As Integer = 262144
    Public Const DefaultIterations As Integer = 4
    Public Const DefaultParallelism As Integer = 2
    Public Const DefaultSaltSize As Integer = 16
    ''' <summary>
    ''' 32 bytes gives a 256-bit key for every derivation; KeyDerivationResult has no length field,
    ''' so this value must stay fixed for stored settings to reproduce their keys.
    ''' </summary>
    Public Const KeyLength As Integer = 32
    ''' <summary>
    ''' These Minimum/Maximum pairs are the ranges ValidateParameters enforces on stored settings:
    ''' memory 64–512 MiB, iterations 1–10, parallelism 1–16 and salt 16–64 bytes. Each default lies
    ''' inside its range.
    ''' </summary>
    Public Const MinimumMemoryKiB As Integer = 65536
    Public Const MaximumMemoryKiB As Integer = 524288
    Public Const MinimumIterations As Integer = 1
    Public Const MaximumIterations As Integer = 10
    Public Const MinimumParallelism As Integer = 1
    Public Const MaximumParallelism As Integer = 16
    Public Const MinimumSaltSize As Integer = 16
    Public Const MaximumSaltSize As Integer = 64
    ''' <summary>
    ''' 1048576 bytes is a 1 MiB cap on the encoded password, checked by ValidatePasswordBytes on
    ''' every public path.
    ''' </summary>
    Public Const MaximumPasswordBytes As Integer = 1048576

    ''' <summary>
    ''' Only shared members are offered, so no instances can be created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CreateDerivedKey(password As String) As KeyDerivationResult
        ' The string overloads reject null, empty and whitespace-only passwords. The byte
        ' overloads check only null, zero length and size, so a byte array of spaces passes there.
        If String.IsNullOrWhiteSpace(password) Then
            Throw New ArgumentException("Passwort darf nicht leer sein.", NameOf(password))
        End If
        Dim passwordBytes As Byte() = Nothing
        Try
            passwordBytes = Encoding.UTF8.GetBytes(password)
            ' The Return inside Try still runs Finally, so the key is already computed before the
            ' UTF-8 copy goes to SecureZero, even when derivation throws.
            Return CreateDerivedKey(passwordBytes)
        Finally
            HeimdallCrypto.SecureZero(passwordBytes)
        End Try
    End Function

    Public Shared Function CreateDerivedKey(passwordBytes As Byte()) As KeyDerivationResult
        ValidatePasswordBytes(passwordBytes, NameOf(passwordBytes))
        ' In VB the bound is the last index, so DefaultSaltSize - 1 = 15 gives 16 bytes.
        Dim salt(DefaultSaltSize - 1) As Byte
        ' A new salt on each call means the same password derived twice gives two different keys;
        ' only the returned Salt lets the key be recomputed later.
        RandomNumberGenerator.Fill(salt)
        Dim key As Byte() = DeriveInternal(passwordBytes, salt, DefaultMemoryKiB, DefaultIterations, DefaultParallelism)
        Return New KeyDerivationResult With {
            .Key = key, .Salt = salt, .KdfName = "Argon2id", .MemoryKiB = DefaultMemoryKiB, .Iterations = DefaultIterations, .Parallelism = DefaultParallelism
        }
    End Function

    Public Shared Function DeriveKey(password As String, salt() As Byte, memoryKiB As Integer, iterations As Integer, parallelism As Integer) As Byte()
        If String.IsNullOrWhiteSpace(password) Then
            Throw New ArgumentException("Passwort darf nicht leer sein.", NameOf(password))
        End If
        Dim passwordBytes As Byte() = Nothing
        Try
            passwordBytes = Encoding.UTF8.GetBytes(password)
            Return DeriveKey(passwordBytes, salt, memoryKiB, iterations, parallelism)
        Finally
            HeimdallCrypto.SecureZero(passwordBytes)
        End Try
    End Function

    ''' <summary>
    ''' Validation runs before Argon2. For example, memoryKiB 32768 throws
    ''' ArgumentOutOfRangeException instead of being passed to the library.
    ''' </summary>
    Public Shared Function DeriveKey(passwordBytes() As Byte, salt() As Byte, memoryKiB As Integer, iterations As Integer, parallelism As Integer) As Byte()
        ValidatePasswordBytes(passwordBytes, NameOf(passwordBytes))
        ValidateParameters(salt, memoryKiB, iterations, parallelism)
        Return DeriveInternal(passwordBytes, salt, memoryKiB, iterations, parallelism)
    End Function

    ''' <summary>
    ''' Being public, this lets callers check stored settings without paying for a derivation.
    ''' </summary>
    Public Shared Sub ValidateParameters(salt() As Byte, memoryKiB As Integer, iterations As Integer, parallelism As Integer)
        If salt Is Nothing OrElse salt.Length < DefaultSaltSize OrElse salt.Length > MaximumSaltSize Then
            Throw New ArgumentException($"Salt muss zwischen {DefaultSaltSize} und {MaximumSaltSize} Byte lang sein.", NameOf(salt))
        End If
        If memoryKiB < MinimumMemoryKiB OrElse memoryKiB > MaximumMemoryKiB Then
            Throw New ArgumentOutOfRangeException(NameOf(memoryKiB), $"Argon2-Speicher muss zwischen {MinimumMemoryKiB} und {MaximumMemoryKiB} KiB liegen.")
        End If
        If iterations < MinimumIterations OrElse iterations > MaximumIterations Then
            Throw New ArgumentOutOfRangeException(NameOf(iterations), $"Argon2-Iterationen müssen zwischen {MinimumIterations} und {MaximumIterations} liegen.")
        End If
        If parallelism < MinimumParallelism OrElse parallelism > MaximumParallelism Then
            Throw New ArgumentOutOfRangeException(NameOf(parallelism), $"Argon2-Parallelität muss zwischen {MinimumParallelism} und {MaximumParallelism} liegen.")
        End If
    End Sub

    Private Shared Function DeriveInternal(passwordBytes() As Byte, salt() As Byte, memoryKiB As Integer, iterations As Integer, parallelism As Integer) As Byte()
        ' MemorySize is given in KiB, as the library expects. No range check happens here, so
        ' callers must pass validated values or the defaults.
        Using argon2 As New Argon2id(passwordBytes)
            argon2.Salt = salt
            argon2.MemorySize = memoryKiB
            argon2.Iterations = iterations
            argon2.DegreeOfParallelism = parallelism
            Return argon2.GetBytes(KeyLength)
        End Using
    End Function

    Private Shared Sub ValidatePasswordBytes(passwordBytes As Byte(), paramName As String)
        If passwordBytes Is Nothing OrElse passwordBytes.Length = 0 Then
            Throw New ArgumentException("Passwort darf nicht leer sein.", paramName)
        End If
        If passwordBytes.Length > MaximumPasswordBytes Then
            Throw New ArgumentException("Passwortdaten sind ungewöhnlich groß.", paramName)
        End If
    End Sub
End Class

''' <summary>
''' Holds everything DeriveKey needs to reproduce Key: salt, KdfName (set to "Argon2id" by
''' CreateDerivedKey) and the three cost settings.
''' </summary>
Public Class KeyDerivationResult
    Public Property Key As Byte()
    Public Property Salt As Byte()
    Public Property KdfName As String
    Public Property MemoryKiB As Integer
    Public Property Iterations As Integer
    Public Property Parallelism As Integer
End Class

End Namespace
