Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

''' <summary>
''' A bindable password manager entry. Password, PIN, TOTP secret and recovery codes are kept as
''' private UTF-8 buffers that are wiped whenever they are replaced or cleared.
''' </summary>
Public Class PasswordManagerEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The string fields start empty, and each setter below turns Nothing into String.Empty. So the
    ''' getters never return Nothing, and bindings never see a null.
    ''' </summary>
    Private _title As String = String.Empty
    Private _userName As String = String.Empty
    Private _email As String = String.Empty
    Private _url As String = String.Empty
    Private _notes As String = String.Empty
    Private _areaId As String = String.Empty
    Private _scope As String = String.Empty
    Private _categoryId As String = String.Empty
    Private _category As String = String.Empty
    ''' <summary>
    ''' The missing flags are plain state set from outside. Nothing in the class derives them, and
    ''' ClearAllData leaves them as they are.
    ''' </summary>
    Private _isAreaMissing As Boolean
    Private _isCategoryMissing As Boolean
    ''' <summary>
    ''' Sensitive values are held only as byte arrays, never as String, so ZeroMemory can overwrite
    ''' their contents. An empty array stands for no value.
    ''' </summary>
    Private _passwordUtf8() As Byte = Array.Empty(Of Byte)
    Private _pinUtf8() As Byte = Array.Empty(Of Byte)
    Private _totpSecretUtf8() As Byte = Array.Empty(Of Byte)
    Private _recoveryCodesUtf8() As Byte = Array.Empty(Of Byte)

    ''' <summary>
    ''' SetField raises this only when a value actually changes. Scope and Category also raise it a
    ''' second time for CategoryDisplay.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The initializers run for each instance, so each new entry gets its own Guid and both
    ''' timestamps start at creation time. Nothing in this class updates UpdatedAtUtc afterwards.
    ''' </summary>
    Public Property Id As Guid = Guid.NewGuid()
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
    Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Nothing is coalesced before the comparison, so setting Nothing on an already empty
            ' title raises no event.
            SetField(_title, If(value, String.Empty))
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _userName
        End Get
        Set(value As String)
            SetField(_userName, If(value, String.Empty))
        End Set
    End Property

    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            SetField(_email, If(value, String.Empty))
        End Set
    End Property

    Public Property Url As String
        Get
            Return _url
        End Get
        Set(value As String)
            SetField(_url, If(value, String.Empty))
        End Set
    End Property

    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            SetField(_notes, If(value, String.Empty))
        End Set
    End Property

    Public Property AreaId As String
        Get
            Return _areaId
        End Get
        Set(value As String)
            SetField(_areaId, If(value, String.Empty))
        End Set
    End Property

    Public Property Scope As String
        Get
            Return _scope
        End Get
        Set(value As String)
            ' CategoryDisplay has no backing field, so bindings learn of a change only through
            ' this extra notification. It is sent only when SetField reports a real change.
            If SetField(_scope, If(value, String.Empty)) Then
                OnPropertyChanged(NameOf(CategoryDisplay))
            End If
        End Set
    End Property

    Public Property CategoryId As String
        Get
            Return _categoryId
        End Get
        Set(value As String)
            SetField(_categoryId, If(value, String.Empty))
        End Set
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            ' Changing Category from "" to "Bank" raises Category and then CategoryDisplay, which
            ' now reads "Bank" instead of the fallback label.
            If SetField(_category, If(value, String.Empty)) Then
                OnPropertyChanged(NameOf(CategoryDisplay))
            End If
        End Set
    End Property

    Public Property IsAreaMissing As Boolean
        Get
            Return _isAreaMissing
        End Get
        Set(value As Boolean)
            SetField(_isAreaMissing, value)
        End Set
    End Property

    Public Property IsCategoryMissing As Boolean
        Get
            Return _isCategoryMissing
        End Get
        Set(value As Boolean)
            SetField(_isCategoryMissing, value)
        End Set
    End Property

    Public ReadOnly Property CategoryDisplay As String
        Get
            ' A whitespace-only value counts as blank. A Category of "  " displays as "Ohne
            ' Kategorie", while the stored Category keeps the spaces.
            Return If(String.IsNullOrWhiteSpace(Category), "Ohne Kategorie", Category)
        End Get
    End Property

    ''' <summary>
    ''' Each Get*BytesCopy returns a fresh array that the caller wipes; each Set*Bytes wipes the
    ''' old buffer and keeps a private clone of the value.
    ''' </summary>
    Public Function GetPasswordBytesCopy() As Byte()
        ' The private buffer is passed only to UrlEntry.CloneBytes and is never returned directly.
        Return UrlEntry.CloneBytes(_passwordUtf8)
    End Function

    ''' <summary>
    ''' Unlike the string setters, the byte setters raise no PropertyChanged, so bound views are not
    ''' notified when a secret changes.
    ''' </summary>
    Public Sub SetPasswordBytes(value() As Byte)
        UrlEntry.ReplaceSensitiveBytes(_passwordUtf8, value)
    End Sub

    Public Function GetPinBytesCopy() As Byte()
        Return UrlEntry.CloneBytes(_pinUtf8)
    End Function

    Public Sub SetPinBytes(value() As Byte)
        UrlEntry.ReplaceSensitiveBytes(_pinUtf8, value)
    End Sub

    Public Function GetTotpSecretBytesCopy() As Byte()
        Return UrlEntry.CloneBytes(_totpSecretUtf8)
    End Function

    Public Sub SetTotpSecretBytes(value() As Byte)
        UrlEntry.ReplaceSensitiveBytes(_totpSecretUtf8, value)
    End Sub

    Public Function GetRecoveryCodesBytesCopy() As Byte()
        Return UrlEntry.CloneBytes(_recoveryCodesUtf8)
    End Function

    Public Sub SetRecoveryCodesBytes(value() As Byte)
        UrlEntry.ReplaceSensitiveBytes(_recoveryCodesUtf8, value)
    End Sub

    Public Sub ClearAllData()
        ' Each buffer is zeroed before its reference is dropped, because discarding the array
        ' alone would leave the bytes in memory until it is collected. The field then points at
        ' the shared empty array, so later getters see no value.
        CryptographicOperations.ZeroMemory(_passwordUtf8)
        _passwordUtf8 = Array.Empty(Of Byte)()
        CryptographicOperations.ZeroMemory(_pinUtf8)
        _pinUtf8 = Array.Empty(Of Byte)()
        CryptographicOperations.ZeroMemory(_totpSecretUtf8)
        _totpSecretUtf8 = Array.Empty(Of Byte)()
        CryptographicOperations.ZeroMemory(_recoveryCodesUtf8)
        _recoveryCodesUtf8 = Array.Empty(Of Byte)()
        ' The missing-flags, Id and timestamps are left as they were.
        Title = String.Empty
        ' Clearing goes through the properties rather than the fields. That raises PropertyChanged
        ' for each value that was not already empty, and clearing Scope or Category also notifies
        ' CategoryDisplay.
        UserName = String.Empty
        Email = String.Empty
        Url = String.Empty
        Notes = String.Empty
        AreaId = String.Empty
        Scope = String.Empty
        CategoryId = String.Empty
        Category = String.Empty
    End Sub

    ''' <summary>
    ''' A deep copy for duplicating: it gets a new Id, because a vault rejects two entries with the
    ''' same Id. The sensitive buffers are copied as their own arrays.
    ''' </summary>
    Public Function Clone() As PasswordManagerEntry
        ' CreatedAtUtc and UpdatedAtUtc are copied unchanged, so the duplicate keeps the source's
        ' timestamps rather than its own creation time. The initializer assigns through the
        ' setters, so it raises events on the new object before any handler can be attached.
        Dim copy As New PasswordManagerEntry With {
            .Id = Guid.NewGuid(),
            .Title = Title,
            .UserName = UserName,
            .Email = Email,
            .Url = Url,
            .Notes = Notes,
            .AreaId = AreaId,
            .Scope = Scope,
            .CategoryId = CategoryId,
            .Category = Category,
            .IsAreaMissing = IsAreaMissing,
            .IsCategoryMissing = IsCategoryMissing,
            .CreatedAtUtc = CreatedAtUtc,
            .UpdatedAtUtc = UpdatedAtUtc
        }

        ' Passing this entry's own buffers depends on each Set*Bytes storing a clone of its
        ' argument. The copy then owns separate arrays that it can wipe without touching this
        ' entry's.
        copy.SetPasswordBytes(_passwordUtf8)
        copy.SetPinBytes(_pinUtf8)
        copy.SetTotpSecretBytes(_totpSecretUtf8)
        copy.SetRecoveryCodesBytes(_recoveryCodesUtf8)

        Return copy
    End Function

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so the setters need not pass it.
    ''' CategoryDisplay is the only name passed explicitly.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The True or False result lets Scope and Category chain their CategoryDisplay notification.
    ''' The default comparer compares strings by value and case-sensitively, so changing "Bank" to
    ''' "bank" counts as a change and raises the event.
    ''' </summary>
    Private Function SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        If EqualityComparer(Of T).Default.Equals(field, value) Then
            Return False
        End If

        field = value
        OnPropertyChanged(propertyName)
        Return True
    End Function

End Class
